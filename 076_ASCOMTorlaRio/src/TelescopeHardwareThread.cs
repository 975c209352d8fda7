/*
 * Runs two polling threads for the mount. The status loop reports status every 0.3 s through the
 * RefreshUI callback, and on newer firmware also reports tracking state. It copies RA, Dec, AZ, AL
 * and LST readings into public fields that other code reads as a cache. The reconnect loop retries
 * every 2 s and, once it succeeds, reports CONNECTED and starts the status loop. Each loop resets
 * its ManualResetEvent on entry and sets it on exit, so the Wait methods block until it ends.
 * SetRefreshUICallBack has to be called before either loop starts, because the callback is invoked
 * without a null check.
 */
using System.Threading;

namespace ASCOM.TorlaRio
{
    public class TelescopeHardwareThread
    {
        /// <summary>
        /// Checked and set under m_freshDataStartLock and cleared by the thread itself on exit, so
        /// a new poller can start only after the previous one has left its loop.
        /// </summary>
        private bool bIsFreshDataThreadRunning = false;
        private readonly object m_freshDataStartLock = new object();
        private volatile bool m_bIsStopFreshData = false;
        /// <summary>
        /// Starts signalled, so waiting before any poller has run returns at once; the thread
        /// resets it when it begins and sets it when it ends.
        /// </summary>
        private ManualResetEvent m_freshDataThreadEvent = new ManualResetEvent(true);
        /// <summary>
        /// Nothing in this class clears it, so after WillClose any loop started later leaves at its
        /// first check.
        /// </summary>
        private volatile bool m_bIsClose = false;

        /// <summary>
        /// Other code sets both flags; the position reads run only while both are true.
        /// </summary>
        public bool m_bIsCacheOn = true;
        public bool m_bIsConnectOn = false;
        /// <summary>
        /// Raw mount replies, kept next to their parsed doubles and rewritten on every pass by the
        /// status thread.
        /// </summary>
        public string m_strRA = "";
        public string m_strDec = "";
        public string m_strAZ = "";
        public string m_strAL = "";
        public string m_strLST = "";

        public double m_fRA = 0.0;
        public double m_fDec = 0.0;
        public double m_fAZ = 0.0;
        public double m_fAL = 0.0;
        public double m_fLST = 0.0;

        private bool m_bIsAutoReconnectThreadRunning = false;
        private volatile bool m_bIsStopAutoReconnectThread = false;
        private ManualResetEvent m_reconnectThreadEvent = new ManualResetEvent(true);

        public delegate void RefreshUICallBack(TelescopeHardware.UI_ACTIONS eUIActions, string strDoing);

        private RefreshUICallBack RefreshUI;

        public void StartToFreshData()
        {
            // The running flag is checked and set under a lock before the thread starts, so two
            // quick calls cannot both start a poller.
            lock (m_freshDataStartLock)
            {
                if (!bIsFreshDataThreadRunning)
                {
                    m_bIsStopFreshData = false;
                    bIsFreshDataThreadRunning = true;
                    Thread freshDataThread = new Thread(FreshDataThead);
                    freshDataThread.Start();
                }
            }
        }

        public void StopToFreshData()
        {
            // This only asks the loop to stop; it ends after finishing its current pass and sleep,
            // so pair it with WaitForFreshDataThreadFinish to be sure it has left.
            m_bIsStopFreshData = true;
        }

        public void WillClose()
        {
            // Unlike the stop flags, this also ends the reconnect loop, and it cuts the status
            // loop short between mount calls without the 0.3 s sleep.
            m_bIsClose = true;
        }

        public void WaitForFreshDataThreadFinish()
        {
            m_freshDataThreadEvent.WaitOne();
        }

        private void FreshDataThead()
        {
            TelescopeHardware.WriteToLog("TelescopeHardwareThread", "Start to refresh data");
            bIsFreshDataThreadRunning = true;
            m_freshDataThreadEvent.Reset();
            // Counts consecutive failed retries; it is reset to zero on recovery and after giving
            // up, so each outage gets a fresh budget of three.
            int nTry = 0;
            while (!m_bIsStopFreshData)
            {
                // While firmware is being updated the mount is left alone and checked again every
                // 0.1 s; because this comes before the close check, closing waits until the update
                // flag clears.
                if (TelescopeHardware.s_bIsUpdatingFirmware)
                {
                    Thread.Sleep(100);
                    continue;
                }
                if (m_bIsClose)
                {
                    break;
                }
                string strStatus = TelescopeHardware.GetStatus();
                // An empty reply is taken as a lost link, and up to three more tries follow 0.1 s
                // apart. Only a reply longer than three characters counts as recovered, so a
                // shorter non-empty reply keeps counting.
                if (strStatus == "")
                {
                    TelescopeHardware.WriteToLog("AccidentDisconnected", "Accidentally Disconnected");
                    while (nTry < 3)
                    {
                        if (m_bIsClose)
                            break;
                        Thread.Sleep(100);
                        nTry++;
                        TelescopeHardware.WriteToLog("AccidentDisconnected", "Try: " + nTry.ToString());
                        strStatus = TelescopeHardware.GetStatus();
                        if (strStatus.Length > 3)
                        {
                            nTry = 0;
                            TelescopeHardware.WriteToLog("AccidentDisconnected", "Recovered");
                            break;
                        }
                    }
                    // Example: three empty retries bring nTry to 3, so the UI is told and the stop
                    // flag set; the loop still finishes this pass, including any position reads,
                    // before the while check ends it.
                    if (nTry == 3)
                    {
                        if (m_bIsClose)
                            break;
                        nTry = 0;
                        TelescopeHardware.WriteToLog("AccidentDisconnected", "To tell FrmMain");
                        RefreshUI.Invoke(TelescopeHardware.UI_ACTIONS.ACCIDENT_DISCONNECTED, "Disconnected");
                        StopToFreshData();
                    }
                }
                else
                {
                    if (m_bIsClose)
                    {
                        break;
                    }
                    RefreshUI.Invoke(TelescopeHardware.UI_ACTIONS.STATUS, strStatus);
                    // Tracking status is queried only from firmware version 110 on; a query error
                    // is logged, and the UI still receives whatever value the call left in
                    // bIsTracking.
                    if (TelescopeHardware.s_nFirmwareVer >= 110)
                    {
                        bool bIsTracking = false;
                        DataProc.FirmwareErrCode eFirmErr = TelescopeHardware.GetTrackingStatus(out bIsTracking);
                        if (eFirmErr != DataProc.FirmwareErrCode.SUCCESS)
                            TelescopeHardware.WriteToLog("FreshUIThead", TelescopeHardware.GetFirmwareErrString(eFirmErr));
                        RefreshUI.Invoke(TelescopeHardware.UI_ACTIONS.TRACKING_STATUS, bIsTracking.ToString());
                    }
                }
                // Each value is read straight from the mount, with m_bIsClose checked between
                // calls, so closing waits for at most one more mount exchange.
                if (m_bIsCacheOn && m_bIsConnectOn && !TelescopeHardware.s_bIsUpdatingFirmware)
                {
                    if (m_bIsClose)
                    {
                        break;
                    }
                    bool bSucc = false;
                    string strRA = TelescopeHardware.GetRA_FromMountDirectly();
                    m_strRA = strRA;
                    double dRA = TelescopeHardware.ParseRA(strRA, out bSucc);
                    m_fRA = dRA;
                    if (m_bIsClose)
                    {
                        break;
                    }
                    string strDec = TelescopeHardware.GetDec_FromMountDirectly();
                    m_strDec = strDec;
                    double dDec = TelescopeHardware.ParseDec(strDec, out bSucc);
                    m_fDec = dDec;
                    if (m_bIsClose)
                    {
                        break;
                    }
                    string strAZ = TelescopeHardware.GetAZ_FromMountDirectly();
                    m_strAZ = strAZ;
                    double dAZ = TelescopeHardware.ParseAZ(strAZ, out bSucc);
                    m_fAZ = dAZ;
                    if (m_bIsClose)
                    {
                        break;
                    }
                    string strAL = TelescopeHardware.GetAL_FromMountDirectly();
                    m_strAL = strAL;
                    double dAL = TelescopeHardware.ParseAL(strAL, out bSucc);
                    m_fAL = dAL;
                    if (m_bIsClose)
                    {
                        break;
                    }
                    string strLST = TelescopeHardware.GetLST_FromMountDirectly();
                    m_strLST = strLST;
                    double dLST = TelescopeHardware.ParseTime(strLST, out bSucc);
                    m_fLST = dLST;
                }
                if (!m_bIsClose)
                {
                    Thread.Sleep(300); //every 0.3s
                }
            }
            // Reached by a stop request, by WillClose, or after giving up on a lost link; any
            // waiter is released here.
            m_freshDataThreadEvent.Set();
            bIsFreshDataThreadRunning = false;
            TelescopeHardware.WriteToLog("TelescopeHardwareThread", "Stop to refresh data");
        }

        public void StartToAutoReconnect()
        {
            TelescopeHardware.WriteToLog("StartToAutoReconnect", "===============================");
            // A second call while the loop runs does nothing; the flag is cleared only when the
            // loop exits.
            if (!m_bIsAutoReconnectThreadRunning)
            {
                m_bIsStopAutoReconnectThread = false;
                m_bIsAutoReconnectThreadRunning = true;
                Thread freshDataThread = new Thread(AutoReconnectThread);
                freshDataThread.Start();
            }
        }

        public void StopToAutoReconnect()
        {
            m_bIsStopAutoReconnectThread = true;
        }

        public void WaitForAutoReconnectThreadFinish()
        {
            m_reconnectThreadEvent.WaitOne();
        }

        private void AutoReconnectThread()
        {
            m_reconnectThreadEvent.Reset();
            while (!m_bIsStopAutoReconnectThread)
            {
                if (m_bIsClose)
                    break;
                // The first attempt also waits 2 s, so any reconnect takes at least that long.
                Thread.Sleep(2000);
                TelescopeHardware.WriteToLog("AutoReconnectThread", "Try");
                // On success the loop stops itself, reports CONNECTED and hands over to the status
                // poller; a failure only logs and retries until the loop is stopped or closed.
                if (TelescopeHardware.ReconnectToAM5())
                {
                    TelescopeHardware.WriteToLog("AutoReconnectThread", "Connect success");
                    m_bIsStopAutoReconnectThread = true;
                    RefreshUI.Invoke(TelescopeHardware.UI_ACTIONS.CONNECTED, "true");
                    StartToFreshData();
                    break;
                }
                else
                {
                    TelescopeHardware.WriteToLog("AutoReconnectThread", "Connect fail");
                }
            }
            m_bIsAutoReconnectThreadRunning = false;
            m_reconnectThreadEvent.Set();
        }

        /// <summary>
        /// Both loops call this callback from their own threads, so the handler runs off the thread
        /// that set it.
        /// </summary>
        public void SetRefreshUICallBack(RefreshUICallBack callBack)
        {
            RefreshUI = callBack;
        }
    }
}
