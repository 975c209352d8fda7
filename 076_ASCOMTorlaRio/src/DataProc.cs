/*
 * Drives a telescope mount by sending short ASCII commands framed by ':' and '#' and turning the
 * text replies into booleans, numbers or enum values. Public setters and getters build a command
 * and pass it to SendCmd, which does not wait, or to SendCmdAndGetData, which waits for a reply.
 * Both route to BLE while isBleConnect is set, and otherwise to the serial port or the TCP socket
 * chosen by bIsUseSerialPort. Each exchange holds locker, so commands run one at a time. BLE
 * replies arrive on another thread through Bluetooth_ValueChanged and are signalled under locker2.
 * SetLogSavingCallBack must be called first, because every log line goes to LogSaving.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Net;
using System.Text;
using System.Threading;
using System.Timers;
using Windows.Devices.Bluetooth;
using Windows.Devices.Enumeration;
using Windows.Devices.Radios;
using Windows.Security.Cryptography;
using Windows.Storage.Streams;
using Windows.UI.Notifications;
namespace ASCOM.TorlaRio
{
    /// <summary>
    /// One instance owns all three transports at once. The flags bIsComPortOpen, bIsSocketOpen and
    /// isBleConnect decide where a command goes and whether it is sent; the devices themselves are
    /// not checked.
    /// </summary>
    public class DataProc
    {
        /// <summary>
        /// True selects the serial port for Connect, DisConnect and command routing, and false
        /// selects the TCP socket; only SetConnectionMode changes it.
        /// </summary>
        private Boolean bIsUseSerialPort = true;
        /// <summary>
        /// Created once and reused; OpenSerialPort sets its name, speed and timeouts only while it
        /// is closed.
        /// </summary>
        private SerialPort serialPort1 = new SerialPort();
        private Socket tcpSocket = null;

        /// <summary>
        /// Each transport method appends the command's action here under locker and skips
        /// CMD_ACTION.NONE; nothing in this class removes entries.
        /// </summary>
        private List<CMD_ACTION> cmdList = new List<CMD_ACTION>();
        /// <summary>
        /// Held for a whole send-and-wait exchange on every transport, so one command's reply
        /// cannot be read by another command.
        /// </summary>
        private object locker = new object();
        /// <summary>
        /// Guards isMessageDown, which the BLE notification thread sets and SendCmdAndGetData_Ble
        /// clears and polls.
        /// </summary>
        private object locker2 = new object();
        //蓝牙
        public List<BleDeviceInfo> DeviceInfos = new List<BleDeviceInfo>();
        public BluetoothLECode bluetooth = new BluetoothLECode("000000ff-0000-1000-8000-00805f9b34fb", "0000ff01-0000-1000-8000-00805f9b34fb", "0000ff01-0000-1000-8000-00805f9b34fb");
        public delegate void sendBleInfo(BleDeviceInfo dev);
        public event sendBleInfo SBleInfo;
        /// <summary>
        /// Invokes SBleInfo only when a handler is attached; Bluetooth_DeviceWatcher_AddedChanged
        /// does not go through here.
        /// </summary>
        public void RaiseEvent(BleDeviceInfo dev)
        {
            if (SBleInfo != null)
            {
                SBleInfo(dev);
            }
        }
        /// <summary>
        /// JYBle shows its own local ToolTip, not this field.
        /// </summary>
        public ToolTip toolTip = new ToolTip();
        /// <summary>
        /// Replaced by a new one-shot timer on each sendConnectBle; stoptimer reacts only to the
        /// instance currently stored here.
        /// </summary>
        private System.Timers.Timer timer = new System.Timers.Timer();
        /// <summary>
        /// Static, so it is shared by every DataProc. It is true while the BLE handshake may keep
        /// trying, stoptimer sets it false when the 15-second timer fires, and JYBle and
        /// sendConnectBle set it back to true.
        /// </summary>
        public static bool isTimerDown = true;

        /// <summary>
        /// Signature of the logger that showMessage forwards every log line to: first a short tag,
        /// then the text.
        /// </summary>
        public delegate void LogSavingCallBack(string strTodo, string strLog);
        public delegate void UITextShowCallBack(CMD_ACTION action, string strDate);

        /// <summary>
        /// Wires the serial receive handler and the two BLE events once, so every later connect
        /// reuses the same handlers.
        /// </summary>
        public DataProc()
        {
            serialPort1.DataReceived += new SerialDataReceivedEventHandler(serialPort1_DataReceived);
            bluetooth.ValueChanged += new BluetoothLECode.eventRun(Bluetooth_ValueChanged);
            bluetooth.DeviceWatcher_AddedChanged += new BluetoothLECode.DeviceWatcher_AddedChangedEvent(Bluetooth_DeviceWatcher_AddedChanged);
        }
        /// <summary>
        /// Runs on the BLE notification thread. Any message containing the "4F-4B" marker counts as
        /// the handshake answer for JYBle. For BLEData messages the dash-separated hex text is
        /// decoded into bleValuel, and isMessageDown is raised for every reply except the marker,
        /// which wakes SendCmdAndGetData_Ble.
        /// </summary>
        private void Bluetooth_ValueChanged(MsgType type, string str, byte[] data = null)
        {
            if (str.Contains("4F-4B"))
            {
                isbleconnected = true;
            }
            if (type == MsgType.BLEData)
            {
                // bleValuel is assigned before the flag is raised under locker2, so a waiter that
                // sees the flag reads the new value.
                bleValuel = getASCII(str);
                lock (locker2)
                {
                    if (!str.Contains("4F-4B"))
                    {
                        isMessageDown = true;
                    }
                }
            }
        }
        /// <summary>
        /// Every watcher report appends a new entry to DeviceInfos, so repeated reports for one
        /// device give repeated entries. The stored Mac is DeviceInfo.DeviceId rather than the Mac
        /// argument, and connectBle later hands it to SelectDeviceFromIdAsync. SBleInfo is invoked
        /// directly, so a handler must be attached before searchBle starts the watcher.
        /// </summary>
        public void Bluetooth_DeviceWatcher_AddedChanged(string Mac, BluetoothLEDevice DeviceInfo)
        {
            BleDeviceInfo dev = new BleDeviceInfo
            {
                Mac = DeviceInfo.DeviceId,
                DeviceName = DeviceInfo.Name,
                DeviceInfo = DeviceInfo
            };
            DeviceInfos.Add(dev);
            SBleInfo(dev);
        }
        /// <summary>
        /// Elapsed handler for the connect timer. The source check ignores timers that
        /// sendConnectBle has already replaced, and clearing isTimerDown makes the JYBle loop give
        /// up.
        /// </summary>
        private void stoptimer(object source, ElapsedEventArgs e)
        {
            if (source == timer)
            {
                isTimerDown = false;
            }
        }
        public void searchBle()
        {
            bluetooth.StartBleDeviceWatcher();
        }
        public void stopSearch()
        {
            bluetooth.StopBleDeviceWatcher();
        }
        /// <summary>
        /// Starts device selection and the 15-second timer, then blocks in JYBle until the
        /// handshake answers or the timer runs out. Returns whether the handshake answered.
        /// </summary>
        public bool connectBle(BleDeviceInfo dev)
        {
            sendConnectBle(dev);
            return JYBle();
        }
        public void sendConnectBle(BleDeviceInfo dev)
        {
            // The call's result is not waited on here; the handshake loop in JYBle decides whether
            // the link counts as usable.
            bluetooth.SelectDeviceFromIdAsync(dev.Mac);
            // The old timer is stopped and isTimerDown is restored before a new 15000 ms one-shot
            // timer starts, so an earlier attempt's expiry cannot cut this one short.
            timer.Stop();
            isTimerDown = true;
            System.Timers.Timer tipTimer = new System.Timers.Timer
            {
                AutoReset = false,
                Enabled = false,
                Interval = 15000
            };
            tipTimer.Elapsed += new ElapsedEventHandler(stoptimer);
            timer = tipTimer;
            tipTimer.Start();
        }

        /// <summary>
        /// Runs two threads and joins both. One shows a modal ToolTip after 200 ms. The other
        /// writes the ":BSxxxxxxxxx#" handshake every 500 ms until the marker sets isbleconnected
        /// or the connect timer clears isTimerDown. isbleconnected is cleared at the top of each
        /// pass, so only a marker that arrives after that point ends the loop. The calling thread
        /// blocks for up to about 15 seconds.
        /// </summary>
        public bool JYBle()
        {
            ToolTip toolTip = new ToolTip();
            Thread showTip = new Thread(() =>
            {
                Thread.Sleep(200);
                toolTip.ShowDialog();
            });
            Thread jyConnect = new Thread(() =>
            {
                do
                {
                    isbleconnected = false;
                    Thread.Sleep(500);
                    bluetooth.Write(Encoding.ASCII.GetBytes(":BSxxxxxxxxx#"));
                    // The timer ran out: isTimerDown is restored for the next attempt and the tip
                    // is closed. isbleconnected stays false, so JYBle returns false and the BLE
                    // routing flags stay unchanged.
                    if (isTimerDown == false)
                    {
                        isTimerDown = true;
                        toolTip.Close();
                        return;
                    }
                } while (isbleconnected == false);
                // The handshake answered. isBleConnect now routes every later command over BLE,
                // and SendIsBleConnect arms the one-shot skip in SetConnectionMode and DisConnect.
                SendIsBleConnect = true;
                isBleConnect = true;
                toolTip.Close();
            });
            showTip.Start();
            jyConnect.Start();
            showTip.Join();
            jyConnect.Join();
            return isbleconnected;
        }
        /// <summary>
        /// One-shot flag set after a BLE handshake; the next call to SetConnectionMode or
        /// DisConnect clears it and returns early.
        /// </summary>
        public bool SendIsBleConnect = false;
        /// <summary>
        /// While true, SendCmd and SendCmdAndGetData use BLE whatever bIsUseSerialPort says; only
        /// DisConnect clears it.
        /// </summary>
        bool isBleConnect = false;
        /// <summary>
        /// The last BLE reply, decoded from hex to ASCII; SendCmdAndGetData_Ble returns it once it
        /// sees isMessageDown.
        /// </summary>
        string bleValuel;
        /// <summary>
        /// Set by any message carrying the "4F-4B" marker; JYBle clears it on each handshake pass
        /// and returns its final value.
        /// </summary>
        bool isbleconnected = false;
        /// <summary>
        /// Raised for each non-marker BLE data reply. It is cleared under locker2 just before a
        /// command is written, so a flag left over from before that write is dropped.
        /// </summary>
        bool isMessageDown = false;
        /// <summary>
        /// Tags each command with what it asks for. NONE is never added to cmdList. During a
        /// firmware update only SET_UPDATEFIRMWARE, GET_FWVER and, for replies, GET_MOUNTTYPE get
        /// through.
        /// </summary>
        public enum CMD_ACTION
        {
            //GET
            GET_DATE,
            GET_TIME,
            GET_DATETIME,
            GET_LST,
            GET_TIMEZONE,
            GET_DAYLIGHT_SAVING_TIME,
            GET_LATI,
            GET_LONGI,
            GET_TARGET_RA,
            GET_TARGET_DEC,
            GET_RA,
            GET_DEC,
            GET_AZ,
            GET_AL,
            GET_PIER,
            GET_TRACKMODE,
            GET_STATUS,
            GET_FWCOMPILETIME,
            GET_FWVER,
            GET_DEVICEMODEL,
            GET_TRACK_RATE,
            GET_TRACK_STATUS,
            GET_GUIDE_RATE,
            GET_GOTO_MIN_ALTITUDE,
            GET_MAXMOVERATE,
            GET_BEEPMODE,
            GET_MERIDIANFLIP,
            GET_ALTITUDELIMITENABLE,
            GET_ALTITUDEUPPERLIMIT,
            GET_ALTITUDELOWERLIMIT,
            GET_MOUNTTYPE,
            GET_MOUNTSN,
            GET_VOLTAGE,
            GET_GP08,

            //SET
            SET_DATE,
            SET_TIME,
            SET_TIMEZONE,
            SET_DAYLIGHT_SAVING_TIME,
            SET_LONGI,
            SET_LATI,
            SET_LATI_LONGI,
            SET_LST,
            SET_TARGET_RA,
            SET_TARGET_DEC,
            SET_GOTO,
            SET_GOTO_MIN_ALTITUDE,
            SET_TARGET_RADEC,
            SET_SYNC_RADEC,
            SET_SYNC,
            SET_TRACKING,
            SET_USERDEFINED_TRACK_RATE,
            SET_UPDATEFIRMWARE,
            SET_MAXMOVERATE,
            SET_BEEPMODE,
            SET_MERIDIANFLIP,
            SET_ENABLEALTITUDELIMIT,
            SET_ALTITUDEUPPERLIMIT,
            SET_ALTITUDELOWERLIMIT,
            SET_DISABLEALTITUDELIMIT,
            SET_CLEARALIGNDATA,
            SET_GUIDE_RATE,
            SET_TRACK_RATE,
            SET_BLE,

            NONE
        }

        /// <summary>
        /// Replaces any earlier logger; the callback runs on whichever thread sends the command
        /// being logged.
        /// </summary>
        public void SetLogSavingCallBack(LogSavingCallBack callBack)
        {
            LogSaving = callBack;
        }
        public void setUITextShowCallBack(SetupDialogForm dialog, UITextShowCallBack callBack)
        {
            setupDialog = dialog;
            showDataToUI = callBack;
        }

        private bool bIsComPortOpen = false;
        private Boolean bIsSocketOpen = false;
        private String strBackFeed;

        private LogSavingCallBack LogSaving;
        private UITextShowCallBack showDataToUI;

        private SetupDialogForm setupDialog;

        private double m_updateFirmwareProgress;
        private bool m_bIsCancelUpdateFirmware;

        /// <summary>
        /// Left empty: serial replies are collected by polling BytesToRead inside
        /// SendCmdAndGetData_Serial while locker is held.
        /// </summary>
        private void serialPort1_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
        }
        /// <summary>
        /// Switching transport closes the one being left if it is open, then records the choice;
        /// BLE is never touched. Right after a BLE connect, the first call only clears
        /// SendIsBleConnect and keeps the current mode.
        /// </summary>
        public void SetConnectionMode(Boolean bIsSerialPort)
        {
        if (SendIsBleConnect == true)
            {
                SendIsBleConnect = false;
                return;
            }

            if (bIsSerialPort == true)
            {
                if (bIsSocketOpen == true)
                {
                    CloseSocket();
                }
            }
            else
            {
                if (bIsComPortOpen == true)
                {
                    CloseSerialPort();
                }
            }
            bIsUseSerialPort = bIsSerialPort;
        }
        /// <summary>
        /// Drops duplicate names, keeps first-seen order, and copies the kept entries into an array
        /// of exactly the right size. For example, COM3, COM1, COM3 gives COM3, COM1.
        /// </summary>
        public String[] GetAvailablePorts()
        {
            string[] tempPortStrs = SerialPort.GetPortNames();
            string[] availablePortStrs = new string[tempPortStrs.Count()];
            int nCount = 0;
            foreach (var temp in tempPortStrs)
            {
                if (!availablePortStrs.Contains(temp))
                {
                    availablePortStrs[nCount] = temp;
                    nCount++;
                }
            }
            string[] resultPortStrs = new string[nCount];
            for (int i = 0; i < nCount; i++)
            {
                resultPortStrs[i] = availablePortStrs[i];
            }
            return resultPortStrs;
        }
        /// <summary>
        /// Opens only the transport picked by SetConnectionMode; BLE goes through connectBle
        /// instead.
        /// </summary>
        public Boolean Connect(String strPortName, String strIP)
        {
            if (bIsUseSerialPort == true)
            {
                return OpenSerialPort(strPortName);
            }
            else
            {
                return OpenSocket(strIP);
            }
        }

        /// <summary>
        /// Follows the same one-shot rule as SetConnectionMode: the first call after a BLE connect
        /// only clears SendIsBleConnect. Nothing here closes the BLE link; isBleConnect is cleared
        /// so commands stop going over BLE.
        /// </summary>
        public void DisConnect()
        {
            isBleConnect = false;
        if (SendIsBleConnect == true)
            {
                SendIsBleConnect = false;
                return;
            }

            if (bIsUseSerialPort == true)
            {
                CloseSerialPort();
            }
            else
            {
                CloseSocket();
            }
        }
        /// <summary>
        /// Once isBleConnect is true this reports connected until DisConnect clears it.
        /// </summary>
        public Boolean GetConnectionStatus()
        {
            if (isBleConnect == true)
            {
                return isBleConnect;
            }
            if (bIsUseSerialPort == true)
            {
                return GetPortStatus();
            }
            else
            {
                return GetSocketStatus();
            }
        }

        /// <summary>
        /// If the port is already open, nothing changes and true is returned, even when portName
        /// differs. Otherwise the port opens at 9600 baud with 500 ms read and write timeouts. Any
        /// exception gives false and clears bIsComPortOpen.
        /// </summary>
        Boolean OpenSerialPort(String portName)
        {
            try
            {
                if (!serialPort1.IsOpen)
                {
                    serialPort1.PortName = portName;
                    serialPort1.BaudRate = 9600;
                    serialPort1.ReadTimeout = 500;
                    serialPort1.WriteTimeout = 500;
                    serialPort1.Open();
                    bIsComPortOpen = true;
                }
            }
            catch
            {
                bIsComPortOpen = false;
                return false;
            }
            return true;
        }
        /// <summary>
        /// Errors from Close are swallowed. The flag is cleared after Close, so a Close that throws
        /// leaves bIsComPortOpen true.
        /// </summary>
        void CloseSerialPort()
        {
            try
            {
                if (serialPort1.IsOpen)
                {
                    serialPort1.Close();
                }
                bIsComPortOpen = false;
            }
            catch
            {
            }
        }
        Boolean GetPortStatus()
        {
            return bIsComPortOpen;
        }

        delegate string ConnectSocketDelegate(IPEndPoint ipep, Socket sock);
        /// <summary>
        /// Runs on a delegate thread for TryConnectSocket; returns an empty string on success, or
        /// the exception message.
        /// </summary>
        string ConnectSocket(IPEndPoint ipep, Socket sock)
        {
            string retResult = "";
            try
            {
                sock.Connect(ipep);
            }
            catch (Exception exc)
            {
                retResult = exc.Message;
            }

            return retResult;
        }
        /// <summary>
        /// Probes the address on port 4030 with a throwaway socket and waits up to 2000 ms for
        /// ConnectSocket to finish. The probe socket is closed either way, and OpenSocket makes the
        /// real connection. A malformed address throws in IPAddress.Parse, which is logged and
        /// gives false.
        /// </summary>
        Boolean TryConnectSocket(String strIP)
        {
            try
            {
                IPEndPoint ipep = new IPEndPoint(IPAddress.Parse(strIP), 4030);//修改网络端口
                Socket trySocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

                ConnectSocketDelegate connectDelegate = new ConnectSocketDelegate(ConnectSocket);

                var result = connectDelegate.BeginInvoke(ipep, trySocket, null, null);
                Boolean connectSuccess = result.AsyncWaitHandle.WaitOne(2000, false);

                trySocket.Close();

                if (connectSuccess)
                {
                    showMessage("ConnectSocket", "Success");
                    return true;
                }
                showMessage("ConnectSocket", "Fail");
            }
            catch (Exception exc)
            {
                showMessage("TryConnectSocket", exc.ToString());
            }
            return false;
        }
        /// <summary>
        /// The probe runs first, and when it reports false nothing more is tried. Otherwise a new
        /// socket connects with a blocking Connect and gets 500 ms send and receive timeouts. Any
        /// exception leaves bIsSocketOpen false, and that flag is the return value.
        /// </summary>
        Boolean OpenSocket(String strIP)
        {
            try
            {
                if (TryConnectSocket(strIP) == false)
                {
                    bIsSocketOpen = false;
                    return false;
                }

                IPEndPoint ipep = new IPEndPoint(IPAddress.Parse(strIP), 4030);//修改网络端口

                tcpSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                tcpSocket.Connect(ipep);
                tcpSocket.ReceiveTimeout = 500;
                tcpSocket.SendTimeout = 500;
                bIsSocketOpen = true;
            }
            catch
            {
                bIsSocketOpen = false;
            }
            return bIsSocketOpen;
        }
        /// <summary>
        /// Does nothing beyond clearing the flag if OpenSocket never created tcpSocket.
        /// </summary>
        void CloseSocket()
        {
            bIsSocketOpen = false;
            if (tcpSocket == null)
            {
                return;
            }
            try
            {
                // Shutdown can throw on a socket that never connected or is already down; the
                // exception is ignored so that Close still runs.
                tcpSocket.Shutdown(SocketShutdown.Both);
            }
            catch
            {
            }
            tcpSocket.Close();
        }
        Boolean GetSocketStatus()
        {
            return bIsSocketOpen;
        }
        
        /// <summary>
        /// Sets time zone, date, time and daylight saving in that order and stops at the first step
        /// the mount rejects. A 10-character strDate is read as year, month and day from positions
        /// 0–3, 5–6 and 8–9, then rebuilt as MM/DD/YY using the last two year digits. Any other
        /// length sends the fixed default date.
        /// </summary>
        public Boolean SyncMountByPC(String strDate, String strTime, int nTimeZoneHour, int nTimeZoneMinute, Boolean bIsDaylightSavingTime)
        {
            if (SetTimeZone(nTimeZoneHour, nTimeZoneMinute) == false)
            {
                return false;
            }

            //月/日/年  Format MM/DD/YY
            String strDateTemp = "01/01/22";
            if (strDate.Length == 10)
            {
                strDateTemp = strDate.Substring(5, 2) + "/" + strDate.Substring(8, 2) + "/" + strDate.Substring(2, 2);
            }
            if (SetDate(strDateTemp) == false)
            {
                return false;
            }

            if (SetTime(strTime) == false)
            {
                return false;
            }

            if (SetDaylightSavingTime(bIsDaylightSavingTime) == false)
            {
                return false;
            }

            return true;
        }

        public void SetMountMode(Boolean bIsEqu)
        {
            if (bIsEqu == true)
            {
                SendCmd(":AP#", CMD_ACTION.NONE);
            }
            else
            {
                SendCmd(":AA#", CMD_ACTION.NONE);
            }
        }

        //Set DateTime
        //Cmd: ":SCMM/DD/YY#" //月/日/年
        //Return: 1-Set Successfully; 0-Incorrect date format
        public Boolean SetDate(String strDate)
        {
            // Wraps an already formatted MM/DD/YY; the reply goes through ParseSetRetValue, so
            // only an exact "1" counts as success.
            strDate = ":SC" + strDate + "#";
            String strGetData = SendCmdAndGetData(strDate, CMD_ACTION.SET_DATE);
            return ParseSetRetValue(strGetData);
        }
        /// <summary>
        /// Zero-pads month and day and keeps only the last two digits of the year; for example 3, 7
        /// and a year ending in 05 give "03/07/05".
        /// </summary>
        public Boolean SetDate(int nMonth, int nDay, int nYear)
        {
            String strDate = String.Format("{0:D2}/{1:D2}/{2:D2}", nMonth, nDay, nYear%100);
            return SetDate(strDate);
        }
        //Cmd: ":GC#"
        //Return: "MM/DD/YY#"
        public String GetDate()
        {
            return SendCmdAndGetData(":GC#", CMD_ACTION.GET_DATE);
        }
        //Cmd: ":SLHH:MM:SS#"
        //Return: 1-Set Successfully; 0-Incorrect local time/data/format
        public Boolean SetTime(String strTime)
        {
            strTime = ":SL" + strTime + "#";
            String strGetData = SendCmdAndGetData(strTime, CMD_ACTION.SET_TIME);
            return ParseSetRetValue(strGetData);
        }
        /// <summary>
        /// Each field is zero-padded to two digits, so 7, 5, 9 becomes "07:05:09" before
        /// SetTime(string) wraps it.
        /// </summary>
        public Boolean SetTime(int nHour, int nMinute, int nSecond)
        {
            String strTime = String.Format("{0:D2}:{1:D2}:{2:D2}", nHour, nMinute, nSecond);
            return SetTime(strTime);
        }
        //Cmd: ":GLHH:MM:SS#"
        //Return: "HH:MM:SS#"
        public String GetTime()
        {
            return SendCmdAndGetData(":GL#", CMD_ACTION.GET_TIME);
        }
        //Cmd: ":SSHHMMSS#"
        //Return: "0#": Unable to set local sidereal time
        //        "1#": Local sidereal time set sussessfully
        public String SetLST(int nHour, int nMinute, int nSecond)
        {
            // The digits are packed with no separators, so 7, 5, 9 becomes ":SS070509#". The raw
            // reply is returned without parsing.
            String strCmd = String.Format(":SS{0:D2}{1:D2}{2:D2}#", nHour, nMinute, nSecond);
            return SendCmdAndGetData(strCmd, CMD_ACTION.SET_LST);
        }
        /// <summary>
        /// strLST is inserted as given, with no formatting or checks.
        /// </summary>
        public String SetLST(String strLST)
        {
            String strCmd = String.Format(":SS{0}#", strLST);
            return SendCmdAndGetData(strCmd, CMD_ACTION.SET_LST);
        }
        public String GetLST()
        {
            return SendCmdAndGetData(":GS#", CMD_ACTION.GET_LST);
        }
        /// <summary>
        /// Needs a reply such as "12:30:45#". The pattern check requires two digits, a colon, two
        /// digits, a colon, two digits and '#', and the fields are read from positions 0, 3 and 6.
        /// That example gives 12 + 30/60 + 45/3600 = 12.5125 hours. On failure it returns -1.0 with
        /// bParseResult false.
        /// </summary>
        public double ParseTime(String strTime, out bool bParseResult)
        {
            bParseResult = false;
            double fTime = -1.0;
            if (!System.Text.RegularExpressions.Regex.IsMatch(strTime, @"[0-9]{2}:[0-9]{2}:[0-9]{2}#"))
            {
                return fTime;
            }

            int nHour = 0;
            if (!Int32.TryParse(strTime.Substring(0, 2), out nHour))
            {
                return fTime;
            }
            int nMinute = 0;
            if (!Int32.TryParse(strTime.Substring(3, 2), out nMinute))
            {
                return fTime;
            }
            int nSecond = 0;
            if (!Int32.TryParse(strTime.Substring(6, 2), out nSecond))
            {
                return fTime;
            }

            fTime = (double)(nHour) + (double)(nMinute) / 60.0 + (double)(nSecond) / 3600.0;
            bParseResult = true;
            return fTime;
        }
        //Dec
        public Boolean SetTimeZone(int nTimeZone)
        {
            // The sign of the offset is inverted before sending. GetPosNegSymbol(double) adds "+"
            // only for zero or more, because D2 already prints a minus. So 8 becomes ":SG-08#" and
            // -5 becomes ":SG+05#".
            nTimeZone = nTimeZone * -1;
            String strCmd = String.Format(":SG{0}{1:D2}#", GetPosNegSymbol(nTimeZone), nTimeZone);
            String strGetData = SendCmdAndGetData(strCmd, CMD_ACTION.SET_TIMEZONE);
            return ParseSetRetValue(strGetData);
        }
        //+HH:MM
        public Boolean SetTimeZone(int nHour, int nMinute)
        {
            // Same inversion as the one-argument overload, applied to the hours only; 8 and 30
            // become ":SG-08:30#".
            nHour = nHour * -1;
            String strCmd = String.Format(":SG{0}{1:D2}:{2:D2}#", GetPosNegSymbol(nHour), nHour, nMinute);
            String strGetData = SendCmdAndGetData(strCmd, CMD_ACTION.SET_TIMEZONE);
            return ParseSetRetValue(strGetData);
        }
        /// <summary>
        /// Inverts the sign of the mount's reply, undoing the flip in SetTimeZone: "-05:00#" reads
        /// as "+05:00#", and a reply with no sign gets a leading "+". An empty reply after a
        /// timeout becomes just "+".
        /// </summary>
        public String GetTimeZone()
        {
            String strTimeZone = SendCmdAndGetData(":GG#", CMD_ACTION.GET_TIMEZONE);
            if (strTimeZone.StartsWith("-"))
            {
                strTimeZone = strTimeZone.Replace("-", "+");
            }
            else if (strTimeZone.StartsWith("+"))
            {
                strTimeZone = strTimeZone.Replace("+", "-");
            }
            else
            {
                strTimeZone = "+" + strTimeZone;
            }
            return strTimeZone;
        }
        public Boolean SetDaylightSavingTime(Boolean bIsDaylightSavingTime)
        {
            String strCmd = ":SH0#";
            if (bIsDaylightSavingTime)
            {
                strCmd = ":SH1#";
            }
            String strGetData = SendCmdAndGetData(strCmd, CMD_ACTION.SET_DAYLIGHT_SAVING_TIME);
            return ParseSetRetValue(strGetData);
        }
        /// <summary>
        /// Three-way result: "1#" and "0#" map to true and false. Anything else, including an empty
        /// reply after a timeout, maps to ML_NONE.
        /// </summary>
        public Common.ML_BOOL GetDaylightSavingTime()
        {
            String strResult = SendCmdAndGetData(":GH#", CMD_ACTION.GET_DAYLIGHT_SAVING_TIME);
            if (strResult == "1#")
            {
                return Common.ML_BOOL.ML_TRUE;
            }
            else if (strResult == "0#")
            {
                return Common.ML_BOOL.ML_FALSE;
            }
            return Common.ML_BOOL.ML_NONE;
        }
        /// <summary>
        /// Degrees, minutes and seconds are zero-padded to two digits with an explicit sign, so 40,
        /// 30, 0 and not negative give ":St+40*30:00#".
        /// </summary>
        public Boolean SetLati(int nLatiDegree, int nLatiMinute, int nLatiSecond, Boolean bNegative)
        {
            String strCmd = String.Format(":St{0}{1:D2}*{2:D2}:{3:D2}#", GetPosNegSymbol(bNegative), nLatiDegree, nLatiMinute, nLatiSecond);
            String strGetData = SendCmdAndGetData(strCmd, CMD_ACTION.SET_LATI);
            return ParseSetRetValue(strGetData);
        }
        /// <summary>
        /// strLati is wrapped as given. Unlike the longitude setters, its sign is not changed.
        /// </summary>
        public Boolean SetLati(string strLati)    //+%02d*%02d:02d
        {
            strLati = ":St" + strLati + "#";
            String strGetData = SendCmdAndGetData(strLati, CMD_ACTION.SET_LATI);

            return ParseSetRetValue(strGetData);
        }
        public String GetLati()
        {
            return SendCmdAndGetData(":Gt#", CMD_ACTION.GET_LATI);
        }
        /// <summary>
        /// Expects the fixed layout sDD*MM:SS, at least 9 characters with a leading sign.
        /// "+40*30:00#" gives 40 + 30/60 = 40.5, and the same text with '-' gives -40.5. Short
        /// input, a missing sign, non-numeric fields or a negative field log an error and return 0
        /// with bParseResult false.
        /// </summary>
        public double ParseLati(String strLati, out bool bParseResult)
        {
            bParseResult = false;
            if (strLati.Length < 9)
            {
                showMessage("ParseLati", "Error: Incorrect Lati " + strLati);
                return 0;
            }

            if (!strLati.StartsWith("+") && !strLati.StartsWith("-"))
            {
                showMessage("ParseLati", "Error: Incorrect Lati " + strLati);
                return 0;
            }
            Boolean bNegative = false;
            if (strLati.StartsWith("-"))
            {
                bNegative = true;
            }
            string strDeg = strLati.Substring(1, 2);
            string strMin = strLati.Substring(4, 2);
            string strSec = strLati.Substring(7, 2);
            int nDeg = 0, nMin = 0, nSec = 0;
            if (Int32.TryParse(strDeg, out nDeg))
            {
                if (Int32.TryParse(strMin, out nMin))
                {
                    if (Int32.TryParse(strSec, out nSec))
                    {
                        if (nDeg >= 0 && nMin >= 0 && nSec >= 0)
                        {
                            double fLati = 0.0;
                            fLati = nDeg + nMin / 60.0 + nSec / 3600.0;
                            if (bNegative)
                            {
                                fLati = -fLati;
                            }
                            bParseResult = true;
                            return fLati;
                        }
                    }
                }
            }
            showMessage("ParseLati", "Error: Incorrect Lati " + strLati);
            return 0;
        }

        /// <summary>
        /// bNegative is inverted before the sign is chosen, the same flip ProcLongi applies to
        /// strings. Degrees are padded to three digits, so 74, 0, 36 with bNegative false give
        /// ":Sg-074*00:36#".
        /// </summary>
        public Boolean SetLongi(int nLongiDegree, int nLongiMinute, int nLongiSecond, Boolean bNegative)    //+000*00:00
        {
            bNegative = !bNegative;
            String strCmd = String.Format(":Sg{0}{1:D3}*{2:D2}:{3:D2}#", GetPosNegSymbol(bNegative), nLongiDegree, nLongiMinute, nLongiSecond);
            String strGetData = SendCmdAndGetData(strCmd, CMD_ACTION.SET_LONGI);
            return ParseSetRetValue(strGetData);
        }
        public Boolean SetLongi(string strLongi)    //+%03d*%02d:02d
        {
            // ProcLongi inverts the sign here, and GetLongi applies the same flip to the mount's
            // reply.
            strLongi = ProcLongi(strLongi); 
            strLongi = ":Sg" + strLongi + "#";
            String strGetData = SendCmdAndGetData(strLongi, CMD_ACTION.SET_LONGI);

            return ParseSetRetValue(strGetData);
        }
        public String GetLongi()
        {
            String strLongi = SendCmdAndGetData(":Gg#", CMD_ACTION.GET_LONGI);
            return ProcLongi(strLongi);
        }
        /// <summary>
        /// 获取马达板电压值
        /// </summary>
        /// <returns></returns>
        public String GetVoltage()
        {
            return SendCmdAndGetData(":Xb#", CMD_ACTION.GET_VOLTAGE);
        }
        /// <summary>
        /// Returns the raw reply to ":GP08#" without parsing.
        /// </summary>
        public String GetGP08()
        {
            return SendCmdAndGetData(":GP08#", CMD_ACTION.GET_GP08);
        }
        /// <summary>
        /// Swaps a leading '-' for '+' or a leading '+' for '-', and prefixes '+' when there is no
        /// sign. Replace acts on every occurrence, and in a normal sDDD*MM:SS value that is only
        /// the leading sign. An empty string becomes "+".
        /// </summary>
        String ProcLongi(string strLongi)
        {
            if (strLongi.StartsWith("-"))
            {
                strLongi = strLongi.Replace("-", "+");
            }
            else if (strLongi.StartsWith("+"))
            {
                strLongi = strLongi.Replace("+", "-");
            }
            else
            {
                strLongi = "+" + strLongi;

            }
            return strLongi;
        }
        /// <summary>
        /// Same rules as ParseLati, but with three degree digits and a 10-character minimum;
        /// "-074*00:36#" gives -(74 + 36/3600) ≈ -74.01.
        /// </summary>
        public double ParseLongi(String strLongi, out bool bParseResult)
        {
            bParseResult = false;
            if (strLongi.Length < 10)
            {
                showMessage("ParseLongi", "Error: Incorrect Longi " + strLongi);
                return 0;
            }
            if (!strLongi.StartsWith("+") && !strLongi.StartsWith("-"))
            {
                showMessage("ParseLongi", "Error: Incorrect Longi " + strLongi);
                return 0;
            }

            Boolean bNegative = false;
            if (strLongi.StartsWith("-"))
            {
                bNegative = true;
            }
            string strDeg = strLongi.Substring(1, 3);
            string strMin = strLongi.Substring(5, 2);
            string strSec = strLongi.Substring(8, 2);
            int nDeg = 0, nMin = 0, nSec = 0;
            if (Int32.TryParse(strDeg, out nDeg))
            {
                if (Int32.TryParse(strMin, out nMin))
                {
                    if (Int32.TryParse(strSec, out nSec))
                    {
                        if (nDeg >= 0 && nMin >= 0 && nSec >= 0)
                        {
                            double fLongi = 0.0;
                            fLongi = nDeg + nMin / 60.0 + nSec / 3600.0;
                            if (bNegative)
                            {
                                fLongi = -fLongi;
                            }
                            bParseResult = true;
                            return fLongi;
                        }
                    }
                }
            }
            showMessage("ParseLongi", "Error: Incorrect Longi " + strLongi);
            return 0;
        }

        /// <summary>
        /// abs(Latitude)<[90], int.str.float smaller than 100
        /// </summary>
        /// <param name="strLati"></param>
        /// <param name="strLongi"></param>
        /// <returns></returns>
        public Boolean SetLatiLongi(string strLati, string strLongi)    //%s&%s, +%02d*%02d:02d&+%03d*%02d:02d 已修正
        {
            // The longitude sign is inverted inline by the same rule as ProcLongi, and the
            // latitude is inserted as given. Both go into one ":SMGE...&...#" command and succeed
            // or fail together.
            if (strLongi.StartsWith("-"))
            {
                strLongi = strLongi.Replace("-", "+");
            }
            else if (strLongi.StartsWith("+"))
            {
                strLongi = strLongi.Replace("+", "-");
            }
            else
            {
                strLongi = "+" + strLongi;

            }
            String strCmd = String.Format(":SMGE{0}&{1}#", strLati, strLongi);
            String strGetData = SendCmdAndGetData(strCmd, CMD_ACTION.SET_LATI_LONGI);

            return ParseSetRetValue(strGetData);
        }

        /// <summary>
        /// After reading RA it sends ":GFR1#" through SendCmdAndGetData and drops that reply. Each
        /// call therefore makes two exchanges and can take up to two reply timeouts.
        /// </summary>
        public String GetRA()
        {
            String strRA = SendCmdAndGetData(":GR#", CMD_ACTION.GET_RA);
            SendCmdAndGetData(":GFR1#", CMD_ACTION.NONE);
            return strRA;
        }
        /// <summary>
        /// Removes every '#', splits on ':' and needs at least three integer fields; "12:30:45#"
        /// gives 12 + 30/60 + 45/3600 = 12.5125. Input under 8 characters or with non-numeric
        /// fields fails. If any field is negative, 0 is returned but bParseResult is still true.
        /// </summary>
        public double ParseRA(String strRA, out bool bParseResult)
        {
            bParseResult = false;

            if (strRA.Length < 8)
            {
                showMessage("ParseRA", "Error: Incorrect ra " + strRA);
                return 0;
            }
            strRA = strRA.Replace("#", "");
            string[] strTemps = strRA.Split(':');
            if (strTemps.Length >= 3)
            {
                int nHour = 0;
                int nMinute = 0;
                int nSecond = 0;
                if (Int32.TryParse(strTemps[0], out nHour))
                {
                    if (Int32.TryParse(strTemps[1], out nMinute))
                    {
                        if (Int32.TryParse(strTemps[2], out nSecond))
                        {
                            double fRA = 0.0f;
                            if (nHour >= 0 && nMinute >= 0 && nSecond >= 0)
                            {
                                fRA = (double)(nHour) + (double)(nMinute) / 60.0 + (double)(nSecond) / 3600.0;
                            }
                            bParseResult = true;
                            return fRA;
                        }
                    }
                }
            }
            showMessage("ParseRA", "Error: Incorrect ra " + strRA);
            return 0;
        }
        /// <summary>
        /// Like GetRA, the read is followed by ":GFD1#", whose reply is discarded.
        /// </summary>
        public String GetDec()
        {
            String strDec = SendCmdAndGetData(":GD#", CMD_ACTION.GET_DEC);
            SendCmdAndGetData(":GFD1#", CMD_ACTION.NONE);
            return strDec;
        }
        /// <summary>
        /// Reads fixed positions from sDD*MM:SS, and the degree field includes the sign character.
        /// "-12*30:00#" parses -12, which is made positive to give 12.5, and the leading '-' then
        /// makes it -12.5. Because positions are fixed, an unsigned three-digit value such as
        /// "251*38:24#" also parses, so ParseAZ and ParseAL can reuse this method. Input under 9
        /// characters or with non-numeric fields returns 0 with bParseResult false.
        /// </summary>
        public double ParseDec(String strDec, out bool bParseResult)
        {
            if (strDec.Length < 9)
            {
                showMessage("ParseDec", "Error: Incorrect dec " + strDec);
                bParseResult = false;
                return 0;
            }
            Boolean bNegative = false;
            if (strDec.StartsWith("-"))
            {
                bNegative = true;
            }
            string strDeg = strDec.Substring(0, 3);
            string strMin = strDec.Substring(4, 2);
            string strSec = strDec.Substring(7, 2);
            int nDeg = 0, nMin = 0, nSec = 0;
            if (Int32.TryParse(strDeg, out nDeg))
            {
                if (Int32.TryParse(strMin, out nMin))
                {
                    if (Int32.TryParse(strSec, out nSec))
                    {
                        if (nDeg < 0)
                        {
                            nDeg = -nDeg;
                        }
                        double fDec = 0.0;
                        fDec = nDeg + nMin / 60.0 + nSec / 3600.0;
                        if (bNegative)
                        {
                            fDec = -fDec;
                        }
                        bParseResult = true;
                        return fDec;
                    }
                }
            }
            showMessage("ParseDec", "Error: Incorrect dec " + strDec);
            bParseResult = false;
            return 0;
        }
        public String GetAZ()
        {
            return SendCmdAndGetData(":GZ#", CMD_ACTION.GET_AZ);
        }
        public double ParseAZ(String strAZ, out bool bParseResult)
        {
            return ParseDec(strAZ, out bParseResult);    //返回251.64，与夏令时无关
        }
        public String GetAL()
        {
            return SendCmdAndGetData(":GA#", CMD_ACTION.GET_AL);
        }
        /// <summary>
        /// Altitude uses the same signed layout; "+45*15:00#" gives 45 + 15/60 = 45.25.
        /// </summary>
        public double ParseAL(String strAL, out bool bParseResult)
        {
            return ParseDec(strAL, out bParseResult);
        }
        //East-East;West-West
        public String GetPierSide()
        {
            return SendCmdAndGetData(":Gm#", CMD_ACTION.GET_PIER);
        }
        public void StopMove()
        {
            SendCmd(":Q#", CMD_ACTION.NONE);
        }
        //Manaul Move Rate
        // 1~9: 1x ~ 512x
        public void SetMoveRate(int nRate)
        {
            // Values below 1 become 1 and values above 9 become 9, then the rate is sent as one
            // digit: 5 gives ":R5#". No reply is read.
            if (nRate < 1)
            {
                nRate = 1;
            }
            if (nRate > 9)
            {
                nRate = 9;
            }
            
            String strCmd = String.Format(":R{0}#", nRate);
            SendCmd(strCmd, CMD_ACTION.NONE);
        }
                /// <summary>
                /// 设置恒星速率0.0~4.0为0.25~隔x天，其余为从1.0开始每秒次数
                /// </summary>
                /// <param name="fRate"></param>
        public void SetMoveRate(double fRate)
        {
            // The rate text comes from ZALDETIACommon.ConvertDoubleToText with two as its second
            // argument and is sent as ":Rv<text>#" without reading a reply.
            showMessage("SetMoveRate", fRate.ToString());

            string sRate = ZALDETIACommon.ConvertDoubleToText(fRate, 2);
            sRate = ":Rv" + sRate + "#";
            SendCmd(sRate, CMD_ACTION.NONE);
        }
        /// <summary>
        /// Always returns 9; the mount is not asked.
        /// </summary>
        public int GetMoveRate()
        {
            return 9;
        }
        /// <summary>
        /// true starts the move with ":Me#", and false stops this direction only with ":Qe#". The
        /// West, North and South methods below follow the same pattern with their own letter.
        /// </summary>
        public void MoveToEast(Boolean bMove)
        {
            if (bMove == true)
            {
                SendCmd(":Me#", CMD_ACTION.NONE);
            }
            else
            {
                SendCmd(":Qe#", CMD_ACTION.NONE);
            }
        }
        public void MoveToWest(Boolean bMove)
        {
            if (bMove == true)
            {
                SendCmd(":Mw#", CMD_ACTION.NONE);
            }
            else
            {
                SendCmd(":Qw#", CMD_ACTION.NONE);
            }
        }
        public void MoveToNorth(Boolean bMove)
        {
            if (bMove == true)
            {
                SendCmd(":Mn#", CMD_ACTION.NONE);
            }
            else
            {
                SendCmd(":Qn#", CMD_ACTION.NONE);
            }
        }
        public void MoveToSouth(Boolean bMove)
        {
            if (bMove == true)
            {
                SendCmd(":Ms#", CMD_ACTION.NONE);
            }
            else
            {
                SendCmd(":Qs#", CMD_ACTION.NONE);
            }
        }
        /// <summary>
        /// ":Te#" enables tracking and ":Td#" disables it. Either reply must be exactly "1" for
        /// true, so an empty reply after a timeout gives false.
        /// </summary>
        public Boolean SetTrackEnable(Boolean bEnable)
        {
            if (bEnable == true)
            {
                String strGetData = SendCmdAndGetData(":Te#", CMD_ACTION.SET_TRACKING);

                return ParseSetRetValue(strGetData);
            }
            else
            {
                String strGetData = SendCmdAndGetData(":Td#", CMD_ACTION.SET_TRACKING);
                Console.WriteLine("停止跟踪：：："+strGetData);
                return ParseSetRetValue(strGetData);
            }
        }
        /// <summary>
        /// Only the first three values have a command and a reply code of their own.
        /// </summary>
        public enum TRACK_RATE
        {
            driveSidereal,
            driveLunar,
            driveSolar,
            driveKing
        }
        /// <summary>
        /// driveKing, like any value other than lunar and solar, falls back to the sidereal command
        /// ":TQ#"; no reply is read.
        /// </summary>
        public void SetTrackRate(TRACK_RATE trackRate)
        {
            String strCmd = ":TQ#";
            if (trackRate == DataProc.TRACK_RATE.driveSidereal)
            {
                strCmd = ":TQ#";
            }
            else if (trackRate == DataProc.TRACK_RATE.driveLunar)
            {
                strCmd = ":TL#";
            }
            else if (trackRate == DataProc.TRACK_RATE.driveSolar)
            {
                strCmd = ":TS#";
            }
            else
            {
                strCmd = ":TQ#";
            }
            SendCmd(strCmd, CMD_ACTION.NONE);
        }
        public TRACK_RATE GetTrackRate()
        {
            String strTrackRate = SendCmdAndGetData(":GT#", CMD_ACTION.GET_TRACK_RATE);
            return ParseTrackRate(strTrackRate);
        }
        /// <summary>
        /// Maps "0#", "1#" and "2#" to sidereal, lunar and solar. Every other reply, including an
        /// empty one, reads as sidereal, so driveKing never comes back from here.
        /// </summary>
        public TRACK_RATE ParseTrackRate(String strTrackRate)
        {
            TRACK_RATE trackRate;
            if (strTrackRate == "0#")
            {
                trackRate = DataProc.TRACK_RATE.driveSidereal;
            }
            else if (strTrackRate == "1#")
            {
                trackRate = DataProc.TRACK_RATE.driveLunar;
            }
            else if (strTrackRate == "2#")
            {
                trackRate = DataProc.TRACK_RATE.driveSolar;
            }
            else
            {
                trackRate = DataProc.TRACK_RATE.driveSidereal;
            }
            return trackRate;
        }
        /// <summary>
        /// Sends ":STR&lt;text&gt;#" using the text from ConvertDoubleToText, and reports success
        /// only on an exact "1" reply.
        /// </summary>
        public Boolean SetUserDefinedTrackRate(double fRate)
        {
            String strRate = ZALDETIACommon.ConvertDoubleToText(fRate, 2);
            strRate = ":STR" + strRate + "#";
            String strGetData = SendCmdAndGetData(strRate, CMD_ACTION.SET_USERDEFINED_TRACK_RATE);

            return ParseSetRetValue(strGetData);
        }
        //errcode:    E1#  01#
        public enum FirmwareErrCode
        {
            /// <summary>
            /// SUCCESS also stands for any reply ParseFirmwareErrCode does not recognise;
            /// GET_DATA_FAILED is not produced by any method in this class.
            /// </summary>
            SUCCESS,
            GET_DATA_FAILED,
            E1,
            E2,
            E3,
            E4,
            E5,
            E6,
            E7,
            E8,
            E9,
            E10,
            E11,
            E12,
            E13
        }
        /// <summary>
        /// "0#" and "1#" give SUCCESS with the matching tracking flag. Anything else leaves
        /// bIsTracking false and is parsed as an error code; an unknown or empty reply still yields
        /// SUCCESS.
        /// </summary>
        public FirmwareErrCode GetTrackingStatus(out Boolean bIsTracking)
        {
            FirmwareErrCode errCode = FirmwareErrCode.SUCCESS;
            String strRate = SendCmdAndGetData(":GAT#", CMD_ACTION.GET_TRACK_STATUS);
            if (strRate == "0#")
            {
                bIsTracking = false;
            }
            else if (strRate == "1#")
            {
                bIsTracking = true;
            }
            else
            {
                bIsTracking = false;
                errCode = ParseFirmwareErrCode(strRate);
            }
            return errCode;
        }
        /// <summary>
        /// Matches the lowercase replies "e1#" to "e13#" exactly. Any other text, including
        /// uppercase, extra characters or an empty reply, leaves SUCCESS.
        /// </summary>
        private FirmwareErrCode ParseFirmwareErrCode(String strErrCode)
        {
            FirmwareErrCode errCode = FirmwareErrCode.SUCCESS;
            switch (strErrCode)
            {
                case "e1#":
                    {
                        errCode = FirmwareErrCode.E1;
                        break;
                    }
                case "e2#":
                    {
                        errCode = FirmwareErrCode.E2;
                        break;
                    }
                case "e3#":
                    {
                        errCode = FirmwareErrCode.E3;
                        break;
                    }
                case "e4#":
                    {
                        errCode = FirmwareErrCode.E4;
                        break;
                    }
                case "e5#":
                    {
                        errCode = FirmwareErrCode.E5;
                        break;
                    }
                case "e6#":
                    {
                        errCode = FirmwareErrCode.E6;
                        break;
                    }
                case "e7#":
                    {
                        errCode = FirmwareErrCode.E7;
                        break;
                    }
                case "e8#":
                    {
                        errCode = FirmwareErrCode.E8;
                        break;
                    }
                case "e9#":
                    {
                        errCode = FirmwareErrCode.E9;
                        break;
                    }
                case "e10#":
                    {
                        errCode = FirmwareErrCode.E10;
                        break;
                    }
                case "e11#":
                    {
                        errCode = FirmwareErrCode.E11;
                        break;
                    }
                case "e12#":
                    {
                        errCode = FirmwareErrCode.E12;
                        break;
                    }
                case "e13#":
                    {
                        errCode = FirmwareErrCode.E13;
                        break;
                    }
            }
            return errCode;
        }
        /// <summary>
        /// Looks up the localised text for each code in SharedResources; GET_DATA_FAILED has no
        /// case and returns an empty string.
        /// </summary>
        public string GetFirmwareErrString(FirmwareErrCode errCode)
        {
            string strErrInfo = "";
            switch (errCode)
            {
                case FirmwareErrCode.SUCCESS:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeSuccessText;//"Success";
                        break;
                    }
                case FirmwareErrCode.E1:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE1Text;// "Load data failed.";
                        break;
                    }
                case FirmwareErrCode.E2:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE2Text;//"Target is beyond HA limit.";
                        break;
                    }
                case FirmwareErrCode.E3:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE3Text;//"Target below horizon.";
                        break;
                    }
                case FirmwareErrCode.E4:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE4Text;//"Object not found.";
                        break;
                    }
                case FirmwareErrCode.E5:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE5Text;//"Goto failed.";
                        break;
                    }
                case FirmwareErrCode.E6:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE6Text;//"Not tracking.";
                        break;
                    }
                case FirmwareErrCode.E7:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE7Text;//"Busy.";
                        break;
                    }
                case FirmwareErrCode.E8:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE8Text;//"Sync failed.";
                        break;
                    }
                case FirmwareErrCode.E9:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE9Text;//"No target set.";
                        break;
                    }
                case FirmwareErrCode.E10:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE10Text;//"Target no set";
                        break;
                    }
                case FirmwareErrCode.E11:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE11Text;//"Target out of limits.";
                        break;
                    }
                case FirmwareErrCode.E12:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE12Text;//"Target azimuth outside limits.";
                        break;
                    }
                case FirmwareErrCode.E13:
                    {
                        strErrInfo = ASCOM.TorlaRio.SharedResources.ErrCodeE13Text;//"Target altitude is outside limits.";
                        break;
                    }
            }
            return strErrInfo;
        }
        /// <summary>
        /// 指向状态下行动后核对此指令
        /// Pulse Guiding
        /// </summary>
        /// <param name="strDirection">"e","w","s","n"</param>
        /// <param name="nDuration">0~3000</param>
        public void SetGuide(String strDirection, int nDuration)
        {
            // Rejects any direction other than the four lowercase letters with a log line. The
            // duration is clamped to 0–3000 and padded to four digits, so "e" with 250 gives
            // ":Mge0250#". No reply is read.
            if (strDirection != "e" && strDirection != "w" && strDirection != "s" && strDirection != "n")
            {
                showMessage("Guiding", "Incorrect guiding direction: " + strDirection);
                return;
            }
            if (nDuration < 0)
            {
                nDuration = 0;
            }
            if (nDuration > 3000)
            {
                nDuration = 3000;
            }
            String strCmd = ":Mg" + strDirection + String.Format("{0:D4}", nDuration) + "#";
            SendCmd(strCmd, CMD_ACTION.NONE);
        }
        //":RgX.X#"
        public void SetGuideRate(double fRate)
        {
            // Rates outside 0.1–0.9 are logged and nothing is sent. This method also calls
            // LogSaving directly, on top of the logging done by the send path.
            if (fRate < 0.1 || fRate > 0.9)
            {
                showMessage("SetGuideRate", fRate.ToString() + " must be between 0.1 ~ 0.9");
                return;
            }
            String strRate = ZALDETIACommon.ConvertDoubleToText(fRate, 2);
            strRate = ":Rg" + strRate + "#";
            LogSaving("SetGuideRate CMD: ", strRate);
            SendCmd(strRate, CMD_ACTION.NONE);
        }
        /// <summary>
        /// Accepts only a 5-character reply ending in '#'. It converts the first four characters
        /// and keeps the value when the converter returns 0 and the result lies in 0.1–0.9, so
        /// "0.50#" gives 0.5. Every other case, including an empty reply, returns 0.5.
        /// </summary>
        public double GetGuideRate()
        {
            String strRate = SendCmdAndGetData(":Ggr#", CMD_ACTION.GET_GUIDE_RATE);
            if (strRate.EndsWith("#") && strRate.Length == 5)
            {
                string strTemp = strRate.Substring(0, 4);
                double fTemp = 0.5;
                if (ZALDETIACommon.ConvertTextToDouble(strTemp, out fTemp) == 0)
                {
                    if (fTemp >= 0.1 && fTemp <= 0.9)
                    {
                        String strLog = fTemp.ToString();
                        showMessage("DataProc GetGuideRate Success value:", strLog);
                        return fTemp;
                    }
                }
            }
            showMessage("DataProc GetGuideRate Fail value:", "0.5");
            return 0.5;
        }
        public void GoHome()
        {
            SendCmd(":hC#", CMD_ACTION.NONE);
        }
        public void Park()
        {
            SendCmd(":hP#", CMD_ACTION.NONE);
        }
        public String GetStatus()
        {
            return SendCmdAndGetData(":GU#", CMD_ACTION.GET_STATUS);
        }
        public String GetFirmwareCompileTime()
        {
            return SendCmdAndGetData(":GVT#", CMD_ACTION.GET_FWCOMPILETIME);
        }
        /// <summary>
        /// The version is logged here and again inside SendCmdAndGetData because of the GET_FWVER
        /// tag.
        /// </summary>
        public String GetFirmwareVer()
        {
            String version = SendCmdAndGetData(":GV#", CMD_ACTION.GET_FWVER);
            showMessage("GetFirmwareVerRe", version);
            return version;
        }
        /// <summary>
        /// Tagged GET_FWVER, so it still goes through during a firmware update.
        /// </summary>
        public String GetHandleFirmwareVer()
        {
            return SendCmdAndGetData(":GVE#", CMD_ACTION.GET_FWVER);
        }
        /// <summary>
        /// Sends the same ":GVP#" as GetMountType but with the GET_DEVICEMODEL tag, which is
        /// blocked during a firmware update.
        /// </summary>
        public String GetMountModel()
        {
            return SendCmdAndGetData(":GVP#", CMD_ACTION.GET_DEVICEMODEL);
        }
        //":SXEE,sHH:MM:SS# From ASCOM
        //":SrHH:MM:SS#" Return: "0#": Failed; "1#": Success
        //":SrHH:MM:SS#" Traditional
        public String SetTargetRA(int nRAD, int nRAM, int nRAS)
        {
            // Fields are zero-padded and joined with colons, so 12, 30, 45 give ":Sr12:30:45#";
            // the raw reply is returned.
            String strRA = String.Format(":Sr{0:D2}:{1:D2}:{2:D2}#", nRAD, nRAM, nRAS);
            return SendCmdAndGetData(strRA, CMD_ACTION.SET_TARGET_RA);
        }
        //":GrMM:SS.T" From ASCOM
        //Returns "#
        //":GrHH:MM#" Traditional
        //Returns "#
        public String GetTargetRA()
        {
            return SendCmdAndGetData(":Gr#", CMD_ACTION.GET_TARGET_RA);
        }
        //":SXEE,sdDD*MM:SS# From ASCOM
        //":SdsDD*MM#" Traditional
        //Returns: "1: Dec Valid
        //         "0: Dec Invalid
        public String SetTargetDec(int nDecD, int nDecM, int nDecS, Boolean bDecNegative)
        {
            // Uses ':' between all three fields plus an explicit sign, so 45, 30, 0 and not
            // negative give ":Sd+45:30:00#"; the raw reply is returned.
            String strDec = String.Format(":Sd{0}{1:D2}:{2:D2}:{3:D2}#",GetPosNegSymbol(bDecNegative), nDecD, nDecM, nDecS);

            return SendCmdAndGetData(strDec, CMD_ACTION.SET_TARGET_DEC);
        }
        public String GetTargetDec()
        {
            return SendCmdAndGetData(":Gd#", CMD_ACTION.GET_TARGET_DEC);
        }
        //":MS# From ASCOM
        //"MS# Tradi 
        //Return: 
        //"0**#Goto is possible
        // "1#: Below horizontal cutoff limit
        // "2#: Above overhead limit
        // "4#: Controller in Standby
        // "7#: Mount is restricted
        // "e<code><sp>message<sp>#: Error Code #
        public FirmwareErrCode GoTo()
        {
            // Only an exact "0#" reply is success. Other replies go through ParseFirmwareErrCode,
            // so an unrecognised or empty reply also comes back as SUCCESS.
            FirmwareErrCode errCode = FirmwareErrCode.SUCCESS;
            String strGetData = SendCmdAndGetData(":MS#", CMD_ACTION.SET_GOTO);
            if (strGetData == "0#")
            {
                errCode = FirmwareErrCode.SUCCESS;
            }
            else
            {
                errCode = ParseFirmwareErrCode(strGetData);
            }
            return errCode;
        }
        //":ShDD# From ASCOM"
        //"ShDD# Tradi
        //Return: "1": Out of range. Perhaps below horizon
        //        "0": OK
        public String SetGotoMinAltitude(int nAltitude)
        {
            // Clamps to 0–89 and pads to two digits, so -3 sends ":Sh00#" and 5 sends ":Sh05#";
            // the raw reply is returned.
            if (nAltitude < 0)
            {
                nAltitude = 0;
            }
            if (nAltitude > 89)
            {
                nAltitude = 89;
            }
            String strAltitude = String.Format(":Sh{0:D2}#", nAltitude);
            return SendCmdAndGetData(strAltitude, CMD_ACTION.SET_GOTO_MIN_ALTITUDE);
        }
        //":ShMM#
        //Return: "HH:MM:SS#;  or "0#;
        public int GetGotoMinAltitude()
        {
            // Expects exactly two digits followed by '#'. A value outside 0–89, or any other
            // reply, returns 0.
            String strAltitude = SendCmdAndGetData(":Gh#", CMD_ACTION.GET_GOTO_MIN_ALTITUDE);
            if (strAltitude.EndsWith("#") && strAltitude.Length == 3)
            {
                String strTemp = strAltitude.Substring(0, 2);
                int value = 9;
                if(Int32.TryParse(strTemp, out value))
                {
                    if (value >= 0 && value <= 89)
                    {
                        return value;
                    }
                }
            }
            return 0;
        }
        //":NSFF# Tradi
        //":NSC# 
        //Return: "0#: Failed
        //        "1#: Success
        public String SetClearAlignData()
        {
            return SendCmdAndGetData(":NSC#", CMD_ACTION.SET_CLEARALIGNDATA);
        }
        
        //":SRlNN#
        //Return: "0#: Failed
        //        "1#: Success
        public String SetMaxMoveRate(int nMaxMoveRate)
        {
            // {0:D} adds no padding, so 5 is sent as ":SRl5#" and 12 as ":SRl12#".
            String strMaxMoveRate = String.Format(":SRl{0:D}#", nMaxMoveRate);
            return SendCmdAndGetData(strMaxMoveRate, CMD_ACTION.SET_MAXMOVERATE);
        }
        //":SRlNN#
        //Return: "0#: Failed
        //        "1#: Success
        public String GetMaxMoveRate()
        {
            return SendCmdAndGetData(":GRl#", CMD_ACTION.GET_MAXMOVERATE);
        }
        //":SBuN#
        //Return: "0#: Failed
        //        "1#: Success
        public String SetBeepMode(int nBeepMode)
        {
            String strBeepMode = String.Format(":SBu{0:D}#", nBeepMode);
            return SendCmdAndGetData(strBeepMode, CMD_ACTION.SET_BEEPMODE);
        }
        public String GetBeepMode()
        {
            String strCmd = String.Format(":GBu#");
            return SendCmdAndGetData(strCmd, CMD_ACTION.GET_BEEPMODE);
        }
        //":SBuN#
        //Return: "0#: Failed
        //        "1#: Success
        public String SetMeridianFlipBehavior(Boolean benableMeridianFlip, Boolean bContinueTrack, int nAngle)
        {
            // Packs the two flags as 1 or 0, then a sign, then the tens and units of the angle's
            // magnitude. Enabled, not continuing and -15 give ":STa10-15#". Magnitudes of 100 or
            // more produce more than two digits.
            String strCmd = String.Format(":STa{0:D}{1:D}{2}{3:D}{4:D}#", 
                benableMeridianFlip ? 1 : 0,
                bContinueTrack ? 1 : 0,
                nAngle >= 0 ? '+' : '-',
                Math.Abs(nAngle / 10),
                Math.Abs(nAngle % 10));
            return SendCmdAndGetData(strCmd, CMD_ACTION.SET_MERIDIANFLIP);
        }
        public String GetMeridianFlipBehavior()
        {
            return SendCmdAndGetData(":GTa#", CMD_ACTION.GET_MERIDIANFLIP);
        }

        //":SBuN#
        //Return: "0#: Failed
        //        "1#: Success
        public String SetEnableAltitudeLimit()
        {
            return SendCmdAndGetData(":SLE#", CMD_ACTION.SET_ENABLEALTITUDELIMIT);
        }
        public String SetDisableAltitudeLimit()
        {
            return SendCmdAndGetData(":SLD#", CMD_ACTION.SET_DISABLEALTITUDELIMIT);
        }
        //":SBuN#
        //Return: "0#: Failed
        //        "1#: Success
        public String GetAltitudeLimitEnable()
        {
            return SendCmdAndGetData(":GLC#", CMD_ACTION.GET_ALTITUDELIMITENABLE);
        }
        /// <summary>
        /// Splits the angle into tens and units with no sign or clamp, so 75 gives ":SLH75#" and 5
        /// gives ":SLH05#".
        /// </summary>
        public String SetAltitudeUpperLimit(int nAngle)
        {
            String strCmd = String.Format(":SLH{0:D}{1:D}#",  nAngle / 10, nAngle % 10);
            return SendCmdAndGetData(strCmd, CMD_ACTION.SET_ALTITUDEUPPERLIMIT);
        }
        public String GetAltitudeUpperLimit()
        {
            return SendCmdAndGetData(":GLH#", CMD_ACTION.GET_ALTITUDEUPPERLIMIT);
        }
        /// <summary>
        /// Same tens-and-units encoding as the upper limit, sent under the ":SLL" prefix.
        /// </summary>
        public String SetAltitudeLowerLimit(int nAngle)
        {
            String strCmd = String.Format(":SLL{0:D}{1:D}#", nAngle / 10, nAngle % 10);
            return SendCmdAndGetData(strCmd, CMD_ACTION.SET_ALTITUDELOWERLIMIT);
        }
        public String GetAltitudeLowerLimit()
        {
            return SendCmdAndGetData(":GLL#", CMD_ACTION.GET_ALTITUDELOWERLIMIT);
        }
        /// <summary>
        /// Tagged GET_MOUNTTYPE, so SendCmdAndGetData lets it through even during a firmware
        /// update.
        /// </summary>
        public String GetMountType()
        {
            return SendCmdAndGetData(":GVP#", CMD_ACTION.GET_MOUNTTYPE);
        }
        public String GetMountSN()
        {
            return SendCmdAndGetData(":GMA#", CMD_ACTION.GET_MOUNTSN);
        }

        //":MS# From ASCOM
        //"MS# Tradi 
        //Return: 
        //"0*MS#Goto is possible
        // "1#: Below horizontal cutoff limit
        // "2#: Above overhead limit
        // "4#: Controller in Standby
        // "7#: Mount is restricted
        // "e<code><sp>message<sp>#: Error Code #
        public FirmwareErrCode GoToTarget(int nRAD, int nRAM, int nRAS, int nDecD, int nDecM, int nDecS, Boolean bDecNegative)
        {
            // RA and Dec go in one ":SMeq" command joined by '&', so 12:30:45 and +45*30:00 give
            // ":SMeq12:30:45&+45*30:00#". Only "0#" means success; other replies go through
            // ParseFirmwareErrCode as in GoTo.
            String strTarget = String.Format(":SMeq{0:D2}:{1:D2}:{2:D2}&{3}{4:D2}*{5:D2}:{6:D2}#",
                    nRAD, nRAM, nRAS, GetPosNegSymbol(bDecNegative), nDecD, nDecM, nDecS);
            FirmwareErrCode errCode = FirmwareErrCode.SUCCESS;
            String strGetData = SendCmdAndGetData(strTarget, CMD_ACTION.SET_TARGET_RADEC);
            if (strGetData == "0#")
            {

                errCode = FirmwareErrCode.SUCCESS;
            }
            else
            {
                errCode = ParseFirmwareErrCode(strGetData);
            }
            return errCode;
        }
        /// <summary>
        /// Built like GoToTarget's command but with the ":SMMC" prefix. Success here is the exact
        /// reply "N/A#", not "0#".
        /// </summary>
        public FirmwareErrCode SyncRADecToMount(int nRAD, int nRAM, int nRAS, int nDecD, int nDecM, int nDecS, Boolean bDecNegative)
        {
            String strTarget = String.Format(":SMMC{0:D2}:{1:D2}:{2:D2}&{3}{4:D2}*{5:D2}:{6:D2}#",
                    nRAD, nRAM, nRAS, GetPosNegSymbol(bDecNegative), nDecD, nDecM, nDecS);
            FirmwareErrCode errCode = FirmwareErrCode.SUCCESS;
            String strGetData = SendCmdAndGetData(strTarget, CMD_ACTION.SET_SYNC_RADEC);
            if (strGetData == "N/A#")
            {

                errCode = FirmwareErrCode.SUCCESS;
            }
            else
            {
                errCode = ParseFirmwareErrCode(strGetData);
            }
            return errCode;
        }
        /// <summary>
        /// Both strings are inserted as given, around '&amp;', after ":SMMC", and the raw reply is
        /// returned.
        /// </summary>
        public String SyncRADecToMount(String strRA, String strDec)
        {
            String strTarget = String.Format(":SMMC{0}&{1}#", strRA, strDec);

            return SendCmdAndGetData(strTarget, CMD_ACTION.SET_SYNC_RADEC);
        }
        public String SyncToMount()
        {
            return SendCmdAndGetData(":CM#", CMD_ACTION.SET_SYNC);
        }
        /// <summary>
        /// Selects the header command and the pause between chunks in UpdateFirmware; HandleWeb
        /// also reads the handle version first.
        /// </summary>
        public enum FIRMWARE_TYPE
        {
            AM5Mount,
            Handle,
            HandleWeb
        }
        /// <summary>
        /// Streams a firmware file to the mount or hand controller. A type-specific header
        /// announces the byte length. The file then goes out in 1024-byte chunks with a short pause
        /// between them, while progress is updated and the cancel flag is checked. Over serial it
        /// returns true right after the last chunk. Over the socket it waits up to 20 seconds for a
        /// reply containing "OK", then answers with ":OK#".
        /// </summary>
        public bool UpdateFirmware(String strFilePath, FIRMWARE_TYPE type)
        {
            double d = 0.0;
            if (FIRMWARE_TYPE.HandleWeb == type)
            {
                // HandleWeb only: the current handle version is parsed as a number after '#' is
                // removed. This runs before the try block, so a reply that is not a number throws
                // out to the caller.
                d = Double.Parse(TelescopeHardware.GetHandleFirmwareVer().Replace("#", ""));
                TelescopeHardware.WriteToLog("AMHFwValue:", "" + d);
            }

            showMessage("UpdateFirmware", "type: " + type.ToString() + ", File: " + strFilePath);
            m_bIsCancelUpdateFirmware = false;

            Int64 nFileLength;
            if (type == FIRMWARE_TYPE.AM5Mount)
            {
                // The mount path sends ":UP#" and then ":WF<length>#"; Handle and HandleWeb each
                // send a single ":HCUP<length>#" or ":WEBUP<length>#". These go through SendCmd,
                // whose update gate lets SET_UPDATEFIRMWARE pass, and none of them waits for a
                // reply.
                SendCmd(":UP#", CMD_ACTION.SET_UPDATEFIRMWARE);
                FileInfo fileInfo = new FileInfo(strFilePath);
                nFileLength = fileInfo.Length;
                SendCmd(":WF" + nFileLength.ToString() + "#", CMD_ACTION.SET_UPDATEFIRMWARE);
            }
            else if (FIRMWARE_TYPE.Handle == type)
            {
                FileInfo fileInfo = new FileInfo(strFilePath);
                nFileLength = fileInfo.Length; ;
                SendCmd(":HCUP" + nFileLength.ToString() + "#", CMD_ACTION.SET_UPDATEFIRMWARE);
            }
            else
            {
                FileInfo fileInfo = new FileInfo(strFilePath);
                nFileLength = fileInfo.Length; ;
                SendCmd(":WEBUP" + nFileLength.ToString() + "#", CMD_ACTION.SET_UPDATEFIRMWARE);
            }

            // The whole file is read into memory up front. If the read returns fewer bytes than
            // FileInfo reported, the method returns false before any chunk is sent.
            FileStream fs = new FileStream(strFilePath, FileMode.Open, FileAccess.Read);
            byte[] fileBytes = new byte[fs.Length];
            if (fs.Read(fileBytes, 0, (int)fs.Length) != nFileLength)
            {
                return false;
            }
            try
            {
                m_updateFirmwareProgress = 0;
                // The chunk count rounds up: a 2500-byte file gives two full chunks plus one more,
                // three in all, and the last one carries 2500 - 2 × 1024 = 452 bytes.
                Int64 nCounts = nFileLength / 1024;
                if (nFileLength % 1024 != 0)
                {
                    nCounts++;
                }
                Thread.Sleep(100);
                for (int i = 0; i < nCounts; i++)
                {
                    Int64 nLength = 1024;
                    if (i == nCounts - 1 && nFileLength % 1024 != 0)
                    {
                        nLength = nFileLength - (nCounts - 1) * 1024;
                    }
                    byte[] data = new byte[nLength];
                    for (int j = 0; j < nLength; j++)
                    {
                        data[j] = fileBytes[i * 1024 + j];
                    }

                    //every package must be responded by '2#'
                    if (bIsUseSerialPort == true)
                    {
                        // Chunks are written straight to the serial port or socket without taking
                        // locker, and never over BLE, even when isBleConnect is set.
                        serialPort1.Write(data, 0, data.Length);
                    }
                    else
                    {
                        int result = tcpSocket.Send(data);
                        Console.WriteLine("send :"+DateTime.Now);
                        // A short send is only logged, and the loop carries on with the next
                        // chunk.
                        if (result != nLength)
                        {
                            showMessage("UpdateFirmware", "Failed to send file data");
                        }
                    }

                    if (i < nCounts - 1)
                    {
                        // The pause between chunks depends on type and transport: 10 ms for the
                        // mount over serial, 100 ms for the mount over the socket, 50 ms for
                        // HandleWeb and 20 ms for Handle. No pause follows the last chunk.
                        if (type == FIRMWARE_TYPE.AM5Mount)
                        {
                            if (bIsUseSerialPort == true)
                            {
                                Thread.Sleep(10);
                            }
                            else
                            {
                                Thread.Sleep(100);
                            }
                        }
                        else if (FIRMWARE_TYPE.HandleWeb == type)
                        {//add web-update-
                            Thread.Sleep(50);
                        }
                        else
                        {
                            Thread.Sleep(20);
                        }
                        // After each non-final chunk, progress is i/(nCounts-1) × 100, so with
                        // three chunks it reads 0 and then 50; it reaches 100 only on success. A
                        // one-chunk file never enters this branch, so there is no division by
                        // zero.
                        m_updateFirmwareProgress = ((double)i / (nCounts - 1)) * 100;
                    }
                    if (i == nCounts - 1)
                    {
                        showMessage("UpdateFirmware", "Send firmware file finish");
                    }

                    // Cancel is checked only after a chunk has been sent, so the chunk in flight
                    // is always finished first.
                    if (m_bIsCancelUpdateFirmware == true)
                    {
                        showMessage("UpdateFirmware", "Updating is cancelled");
                        return false;
                    }
                }
                // Over serial there is no acknowledgement step; success is reported as soon as the
                // last chunk is written.
                if (bIsUseSerialPort == true)
                {
                    m_updateFirmwareProgress = 100;
                    return true;
                }

                //wait for response
                showMessage("UpdateFirmware", "Wait for OK");
                // When nothing is buffered, the socket wait polls Available every 100 ms, up to
                // 100 times, then drains everything buffered into strRetData. A drained reply
                // containing "OK" is answered with ":OK#" and sets progress to 100. Otherwise the
                // loop repeats until 20000 ms have passed since dtStart.
                DateTime dtStart = DateTime.Now;
                int nTimeOut = 20000;
                do
                {
                    int availableBytes = tcpSocket.Available;
                    if (availableBytes == 0)
                    {
                        int tryCounts = 100;
                        int i = 0;
                        for (; i < tryCounts; i++)
                        {
                            if (m_bIsCancelUpdateFirmware == true)
                            {
                                showMessage("UpdateFirmware", "Updating is cancelled");
                                return false;
                            }
                            Thread.Sleep(100);
                            availableBytes = tcpSocket.Available;
                            if (availableBytes > 0)
                            {
                                showMessage("UpdateFirmware", "Wait Available: Got");
                                break;
                            }
                        }

                        if (i == tryCounts - 1)
                        {
                            showMessage("UpdateFirmware", "Failed to receive data.");
                            return false;
                        }
                    }


                    string strRetData = "";
                    while (availableBytes > 0)
                    {
                        if (m_bIsCancelUpdateFirmware == true)
                        {
                            showMessage("UpdateFirmware", "Updating is cancelled");
                            return false;
                        }
                        byte[] bytes = new byte[availableBytes];
                        Array.Clear(bytes, 0, availableBytes);
                        tcpSocket.Receive(bytes);
                        string strResult = Encoding.ASCII.GetString(bytes);
                        showMessage("UpdateFirmware", "Receive: " + strResult);
                        strRetData += strResult;
                        // Two or more '#' in one read means several replies arrived together; for
                        // example "2#2#" splits into three parts. This is only logged.
                        if (strResult.Split('#').Length >= 3)
                        {
                            showMessage("UpdateFirmware", "PackageTogether:" + strResult);
                        }
                        availableBytes = tcpSocket.Available;
                    }
                    if (strRetData.Contains("OK"))
                    {
                        SendCmd(":OK#", CMD_ACTION.SET_UPDATEFIRMWARE);
                        m_updateFirmwareProgress = 100;
                        return true;
                    }
                    TimeSpan ts = DateTime.Now - dtStart;
                    if (ts.TotalMilliseconds > nTimeOut)
                    {
                        showMessage("UpdateFirmware", "UpdateFirmware Failed!");
                        return false;
                    }
                } while (true);
            }
            catch (Exception ex)
            {
                showMessage("UpdateFirmware", "error:" + ex.ToString());
                return false;
            }
        }
        /// <summary>
        /// A percentage from 0 to 100 written by UpdateFirmware; it keeps its last value after a
        /// cancel or a failure.
        /// </summary>
        public double GetUpdateFirmwareProgress()
        {
            return m_updateFirmwareProgress;
        }
        /// <summary>
        /// Sets the flag that UpdateFirmware polls between chunks and while waiting for the
        /// acknowledgement; UpdateFirmware clears it again when it starts.
        /// </summary>
        public void CancelUpdateFirmware()
        {
            m_bIsCancelUpdateFirmware = true;
        }

        /// <summary>
        /// Single entry point for commands that expect a reply. While
        /// TelescopeHardware.s_bIsUpdatingFirmware is set, any action other than
        /// SET_UPDATEFIRMWARE, GET_FWVER and GET_MOUNTTYPE returns an empty string without sending.
        /// After that, BLE wins whenever isBleConnect is true; otherwise bIsUseSerialPort picks
        /// serial or socket, and GET_FWVER replies are logged once more.
        /// </summary>
        String SendCmdAndGetData(String strCmd, CMD_ACTION action)
        {

            if (TelescopeHardware.s_bIsUpdatingFirmware == true)
            {
                if (action != CMD_ACTION.SET_UPDATEFIRMWARE)
                {
                    if (action != CMD_ACTION.GET_FWVER)  
                    {
                        if(action != CMD_ACTION.GET_MOUNTTYPE)
                        return "";
                    }
                }
               
            }
            #region 白A/EQ5 BLE
            if (isBleConnect)
            {
                {
                    return SendCmdAndGetData_Ble(strCmd, action);
                }
            }
            #endregion
            #region SerialPort

            if (bIsUseSerialPort == true)
            {
                if (action == CMD_ACTION.GET_FWVER)
                {
                    String feedback = SendCmdAndGetData_Serial(strCmd, action);
                    showMessage("SendCmdAndGetData_Serial GET_FWVER", feedback);
                    return feedback;
                }
                else
                {
                   
                    return SendCmdAndGetData_Serial(strCmd, action);
                }
            }
            #endregion
            #region Socket
            else
            {
                if (action == CMD_ACTION.GET_FWVER)
                {
                    String feedback = SendCmdAndGetData_Socket(strCmd, action);
                    showMessage("SendCmdAndGetData_Socket GET_FWVER", feedback);
                    return feedback;
                }
                else
                {
                   
                    return SendCmdAndGetData_Socket(strCmd, action);
                }
            }

            #endregion
        }
        /// <summary>
        /// Replies come back through Bluetooth_ValueChanged on another thread. This method polls
        /// isMessageDown under locker2 every 100 ms, for 30 tries, about 3 seconds. On timeout it
        /// returns an empty string.
        /// </summary>
        string SendCmdAndGetData_Ble(String strCmd, CMD_ACTION action)
        {
            // locker is held for the whole wait, including up to three seconds of sleeping, so
            // every other command on any transport queues behind this one.
            lock (locker)
            {
                // The action is recorded before the send, so a command that fails or times out is
                // still listed.
                if (action != CMD_ACTION.NONE)
                {
                    cmdList.Add(action);
                }
                try
                {
                    lock (locker2)
                    {
                        // Clearing the flag before the write drops any signal left over from
                        // before this command.
                        isMessageDown = false;
                    }
                    BleSend(strCmd);

                    showMessage("--> ", strCmd);
                    int times = 0;
                    do
                    {
                        lock (locker2)
                        {
                            if (isMessageDown == true)
                            {
                                isMessageDown = false;
                                break;
                            }
                        }
                        Thread.Sleep(100);
                        times++;
                    }
                    while (times < 30);
                    if(times >= 30)
                    {
                        showMessage("time out after 3 seconds",strCmd);
                        return "";
                    }
                    showMessage("<--", bleValuel);
                    return bleValuel;
                }

                catch
                {
                    showMessage("Failed to connect the Ble", "Please check the Ble and reconnect it");
                    return "";
                }
            }
        }
       
        /// <summary>
        /// Writes without waiting and without taking locker.
        /// </summary>
        void BleSend(String strCmd)
        {
            bluetooth.Write(Encoding.ASCII.GetBytes(strCmd));
        }
        /// <summary>
        /// Sends the command with WriteLine, which appends the port's NewLine, then polls every 1
        /// ms for up to 2000 ms for the first byte. It drains BytesToRead until it reads 0, so only
        /// bytes already buffered at that moment are returned. When the port flag is clear it
        /// returns an empty string without sending; exceptions are logged and also return an empty
        /// string.
        /// </summary>
        string SendCmdAndGetData_Serial(String strCmd, CMD_ACTION action)
        {
            if (CheckComPort() == false)
            {
                return "";
            }

            lock (locker)
            {
                if (action != CMD_ACTION.NONE)
                {
                    cmdList.Add(action);
                }
                try
                {
                    serialPort1.WriteLine(strCmd);
                    showMessage("--> ", strCmd);

                    //wait for response
                    int bytes = serialPort1.BytesToRead;
                    // On timeout the loop only logs and breaks. bytes stays 0, so the method
                    // returns an empty string.
                    if (bytes == 0)
                    {
                        DateTime dtStart = DateTime.Now;
                        int nTimeOut = 2000;
                        do
                        {
                            Thread.Sleep(1);
                            bytes = serialPort1.BytesToRead;
                            if (bytes > 0)
                            {
                                break;
                            }
                            
                            TimeSpan ts = DateTime.Now - dtStart;
                            if( ts.TotalMilliseconds > nTimeOut)
                            {
                                showMessage("<-- ", "Failed to receive data.");
                                break;
                            }
                        } while (true);
                    }
    
                    string strRetData = "";
                    while (bytes > 0)
                    {
                        byte[] bytesTemp = new byte[bytes];
                        Array.Clear(bytesTemp, 0, bytes);
                        serialPort1.Read(bytesTemp, 0, bytes);
                        string result = Encoding.ASCII.GetString(bytesTemp);
                        showMessage("<-- ", result);

                        strRetData += result;

                        bytes = serialPort1.BytesToRead;
                    }

                    return strRetData;
                }
    
                catch
                {
                    showMessage("Failed to connect the serial port", "Please check the cable and reconnect it");
                    return "";
                }
            }            
        }

        /// <summary>
        /// Same exchange as the serial version, over tcpSocket. It sends the ASCII bytes, polls
        /// Available every 1 ms for up to 2000 tries, then drains whatever is buffered and returns
        /// it joined. With nothing received it returns an empty string.
        /// </summary>
        String SendCmdAndGetData_Socket(String strCmd, CMD_ACTION action)
        {
            if (CheckSocket() == false)
            {
                return "";
            }
            lock (locker)
            {
                if (action != CMD_ACTION.NONE)
                {
                    cmdList.Add(action);
                }
                try
                {
                    int bytesSent;
                    bytesSent = tcpSocket.Send(Encoding.ASCII.GetBytes(strCmd));
                    showMessage("--> ", strCmd);
                    // ASCII gives one byte per character, so a sent count below the string length
                    // means the command went out incomplete. This is logged and the wait goes on.
                    if (bytesSent != strCmd.Length)
                    {
                        showMessage("send cmd", "failed to send complete command");
                    }

                    //wait for response
                    int bytes = tcpSocket.Available;
                    if (bytes == 0)
                    {
                        int nTimeOut = 2000;
                        int i = 0;
                        for (; i < nTimeOut; i++)
                        {
                            Thread.Sleep(1);
                            bytes = tcpSocket.Available;
                            if (bytes > 0)
                            {
                                break;
                            }
                        }
                        if(i == nTimeOut -1)
                        {
                            showMessage("<-- ", "Failed to receive data.");
                        }
                    }

                    string strRetData = "";
                    while (bytes > 0)
                    {
                        byte[] bytesTemp = new byte[bytes];
                        Array.Clear(bytesTemp, 0, bytes);
                        tcpSocket.Receive(bytesTemp);
                        string result = Encoding.ASCII.GetString(bytesTemp);
                        showMessage("<-- ", result);
                        strRetData += result;
                        // Several '#' in one read means more than one reply arrived together; for
                        // example "1#0#" splits into three parts. This is logged, and the text is
                        // still returned whole.
                        if (result.Split('#').Length >= 3)
                        {
                            showMessage("PackageTogether", result);
                        }
                        bytes = tcpSocket.Available;
                    }
                    return strRetData;
                }
                
                catch
                {
                    showMessage("Failed to connect the socket", "Please check the network and reconnect it");
                    return "";
                }
            }
        }

        /// <summary>
        /// Counterpart of SendCmdAndGetData that does not wait for a reply. Its update gate lets
        /// only SET_UPDATEFIRMWARE and GET_FWVER through, not GET_MOUNTTYPE. After that it chooses
        /// BLE, serial or socket the same way.
        /// </summary>
        void SendCmd(String strCmd, CMD_ACTION action)
        {
            if (TelescopeHardware.s_bIsUpdatingFirmware == true)
            {
                if (action != CMD_ACTION.SET_UPDATEFIRMWARE)
                {
                    if (action != CMD_ACTION.GET_FWVER)
                        return;
                }
            }
            if (isBleConnect)
            {
                SnedCmd_Ble(strCmd, action);
                return;
            }
            if (bIsUseSerialPort == true)
            {
                SendCmd_Serial(strCmd, action);
            }
            else
            {
                SendCmd_Socket(strCmd, action);
            }
        }
        /// <summary>
        /// No reply is read, so any bytes the mount sends back stay in the port buffer. The next
        /// SendCmdAndGetData_Serial finds them already waiting and drains them into its own result.
        /// </summary>
        void SendCmd_Serial(String strCmd, CMD_ACTION action)
        {
            if (CheckComPort() == false)
            {
                return;
            }

            lock (locker)
            {
                try
                {
                    if (action != CMD_ACTION.NONE)
                    {
                        cmdList.Add(action);
                    }
                    serialPort1.WriteLine(strCmd);
                    showMessage("--> ", strCmd);
                }
                catch
                {
                    showMessage("Failed to connect the serial port", "Please check the cable and reconnect it");
                }
            }
        }
        /// <summary>
        /// Unlike the serial and socket paths, there is no open check; the write goes to the BLE
        /// link whenever isBleConnect routed here, and failures are only logged.
        /// </summary>
        void SnedCmd_Ble(String strCmd, CMD_ACTION action)
        {
            lock(locker)
            {
                try
                {
                    if (action != CMD_ACTION.NONE)
                    {
                        cmdList.Add(action);
                    }
                    bluetooth.Write(Encoding.ASCII.GetBytes(strCmd));
                }
                catch
                {
                    showMessage("Failed to connect the Ble", "Please check the Ble and reconnect it");
                }
            }
        }
        /// <summary>
        /// Sends without waiting for a reply; a short send or an exception is only logged.
        /// </summary>
        void SendCmd_Socket(String strCmd, CMD_ACTION action)
        {
            if (CheckSocket() == false)
            {
                return;
            }

            lock (locker)
            {
                try
                {
                    if (action != CMD_ACTION.NONE)
                    {
                        cmdList.Add(action);
                    }
                    int bytesSent;
                    bytesSent = tcpSocket.Send(Encoding.ASCII.GetBytes(strCmd));
                    showMessage("--> ", strCmd);
                    if (bytesSent != strCmd.Length)
                    {
                        showMessage("send cmd", "failed to send complete command");
                    }
                }
                catch
                {
                    showMessage("send cmd", "failed to send command");
                }
            }
        }
        /// <summary>
        /// Checks the flag kept by OpenSerialPort and CloseSerialPort, not the port itself, and
        /// logs when the flag is false.
        /// </summary>
        Boolean CheckComPort()
        {
            if (bIsComPortOpen == false)
            {
                showMessage("error", "The serial port is not open");
                return false;
            }
            return true;
        }
        /// <summary>
        /// Checks the flag kept by OpenSocket and CloseSocket, not the socket itself, and logs when
        /// the flag is false.
        /// </summary>
        Boolean CheckSocket()
        {
            if (bIsSocketOpen == false)
            {
                showMessage("error", "The socket is not connect");
                return false;
            }
            return true;
        }

        /// <summary>
        /// For signed numbers: returns "+" for zero or more and an empty string for negatives,
        /// because D2 formatting already prints the minus, so -8 appears as "-08".
        /// </summary>
        string GetPosNegSymbol(double dec)
        {
            if(dec >= 0)
            {
                return "+";
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// For magnitudes whose sign is held separately: returns "-" when bNegative is true and "+"
        /// otherwise.
        /// </summary>
        string GetPosNegSymbol(bool bNegative)
        {
            if (bNegative == true)
            {
                return "-";
            }
            else
            {
                return "+";
            }
        }
        #region debug
        private void showMessage(string strToDo, string strLog)
        {
            LogSaving(strToDo, strLog);
        }
        #endregion
        /// <summary>
        /// Only the exact string "1" is success. Any other text, including an empty reply after a
        /// timeout, gives false.
        /// </summary>
        public bool ParseSetRetValue(String strSetRetValue)
        {
            if (strSetRetValue == "1")
            {
                return true;
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// Turns dash-separated hex pairs from the BLE layer into ASCII text: "31-23" becomes bytes
        /// 0x31 and 0x23, which is "1#". A part that is not valid hex makes Convert.ToByte throw,
        /// and the exception leaves Bluetooth_ValueChanged.
        /// </summary>
        private String getASCII(String input)
        {
            String[] inputs = input.Split('-');
            byte[] bytes = new byte[inputs.Length];
            for (int i = 0; i < inputs.Length; i++)
            {
                bytes[i] = Convert.ToByte(inputs[i], 16);
            }
            return Encoding.ASCII.GetString(bytes);
        }

    }



}
