/*
 * Drives a telescope mount over a line-based text protocol: each public operation formats a
 * "$"-prefixed command (or a URL-style query built on strUrl), sends it, and checks or parses a
 * single-line reply, usually shaped NAME=field,field. Most exchanges go through SendTcpCmd, which
 * holds syncLock so its callers have only one request in flight and retries up to RETRY times over
 * the UdpCom port; the Client TCP path is reached through SendCmd, ReciveData and SendTcpCmd_2. A
 * 100 ms timer resends the current axis rates about once a second while a rate move is active,
 * using dAxisRate and nPulsMove, which SetPulseSpeed and MoveAxis set. Status and site queries
 * share cached fields, and settings are loaded from and saved to the current user's registry.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using ASCOM.Astrometry;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Net.Security;
using System.Threading;
using System.Threading.Tasks;
using System.Globalization;

namespace ASCOM.GarriRia
{
    /// <summary>
    /// GetInstance hands out one instance created in a static field; the constructor is also
    /// public, and each instance it creates starts its own timer.
    /// </summary>
    public class TcpCom
    {
        public Double dDrvVersion = 2.3;
        /// <summary>
        /// Set by sendCommand from the text after $SYVER=, or 0 when that text is not a number.
        /// </summary>
        public Double dWluVersion;

        public Client client = new Client();
        /// <summary>
        /// Chooses the transport in SendCmd, ReciveData, SendTcpCommand and GetTcpConnectStat;
        /// SendTcpCmd uses the UDP port whatever this holds.
        /// </summary>
        public bool bUdp;

        private bool bLockBusy = false;
        private UdpCom clsudp = new UdpCom();

        private System.Threading.Timer timer;

        public string strUrl;                                                                   // Website URL
        public bool bSaveLog;                                                                   // Save history mode
        public bool bInitOff;
        public string strVersion;                                                               // Firmeware Version
        /// <summary>
        /// Attempt limit shared by SendTcpCmd, SendTcpCmd_2, sendCommand and the URL-style
        /// commands.
        /// </summary>
        private const int RETRY = 3;                                                            // Max retry
        public volatile bool bConnect;                                                          // Connection Status
        public volatile bool bConnected;
        private volatile bool bConnectOld;
        public bool bChkFirme;                                                                  // CheckFirmeware
        public volatile bool bPark;                                                             // Park Status

        /// <summary>
        /// Used twice: as the limit in seconds for waiting on bBusy in SendTcpCommand, and as the
        /// largest clock difference SetTime accepts.
        /// </summary>
        private const double TIMEOVER = 5;                                                      // Time Over(Sec)
        private const string RegPath = "Software\\ASCOM\\Driver\\Telescope\\GarriRia";
        /// <summary>
        /// -1 means no rate move is being repeated; 0 to 9 count 100 ms timer ticks, and the rates
        /// are resent on the tenth.
        /// </summary>
        private int nPulsMove = -1;
        /// <summary>
        /// nGetStat is counted down by OnTimer only after bMtVer has been set by a $MTVER reply in
        /// sendCommand.
        /// </summary>
        private int nGetStat;
        private bool bMtVer = false;
        public Double dLongitude;
        public Double dLatitude;
        public Double dTimeZone;
        public String strTimeZone;
        /// <summary>
        /// Number of 10 ms polls SendTcpCmd makes per attempt while waiting for a reply; 50 gives
        /// about half a second.
        /// </summary>
        public int nWaitAck = 50;
        private string strStatData = "";

        /// <summary>
        /// Serializes SendTcpCmd and SendTcpCmd_2, including the sends made from the timer thread,
        /// so one request's reply is read before the next request goes out.
        /// </summary>
        private readonly object syncLock = new object();

        /// <summary>
        /// Taken by SendTcpCommand for one exchange; cleared after the UDP exchange or in the
        /// finally of tcptxrx.
        /// </summary>
        private bool bBusy;                                                                     // Communication busy
        public bool bPulseGuiding;                                                              // Move command busy
        /// <summary>
        /// Both arrays have four slots in the order of Move's arguments (north, south, east, west):
        /// tmMoveStop holds when that direction's pulse ends and nMoveDir whether it is on (1) or
        /// off (0).
        /// </summary>
        private DateTime[] tmMoveStop;
        private byte[] nMoveDir;
        private bool bSetMoveBusy;
        /// <summary>
        /// Last values parsed from a $MTSTA? reply; GetStatus hands these back when a new reply
        /// cannot be parsed.
        /// </summary>
        private Double ram = 0;
        private Double decm = 0;
        private bool gotom = false;
        /// <summary>
        /// Fields 6 and 7 of the last status reply read by GetStatus, used only in the GetPierSide
        /// log line.
        /// </summary>
        private Double dbgAz = 0;
        private Double dbgAlt = 0;

        public int nMountModel;
        public string[] strLongi = new string[3];
        public string[] strLati = new string[3];
        public string strMtModelName;
        public string[] strMountModel = { "---", "AXD or AXD2", "SXP", "---", "---", "SXD2", "AP", "SX2", "---", "---", "AXJ", "SXP2", "---", "---", "---", "---" };

        public int nGtSpeedIx;
        public int nGtSpeed;
        public bool bGtActive;
        public int[] nGtMxSpeed = new int[2];
        public int nMtPower;
        public bool bMtPower;
        public bool bMtPolarSet;
        public bool bMtPolarActive;
        public int nMtLedLevel;
        public int nMtLedTime;
        public int nMtLedTimeIx;
        public int nMtPolarLed;
        public int nMoOver;
        public int nMoStep;
        public int nMoOver2;
        public bool bMoEast;
        public int nMoGoto;
        public bool bMoActive;
        public float dAtRa;
        public float dAtDec;
        public bool bAtActive;
        public int nBkRa;
        public int nBkDec;
        public bool bBkActive;
        public string sWfSsid;
        public string sWfPassword;
        public bool bWfActive;
        public int nWfChanel;
        public bool bWfcActive;
        public float dFvWirelessUnit;
        public float dFvAppli;
        public float dFvMount;
        public int nHealthWl;
        public int nAlign;
        /// <summary>
        /// Park target; SetPark overwrites it with the current status position, and Park sends it
        /// with first argument 2.
        /// </summary>
        public double dParkAz = 270;
        public double dParkAlt;
		/// <summary>
		/// Last rates from SetPulseSpeed, already multiplied by 240; MovePulse applies them with a
		/// sign chosen by direction.
		/// </summary>
		public double dRaRate=0;
		public double dDecRate=0;
		/// <summary>
		/// Per-axis rates indexed by the TelescopeAxes value and multiplied by 240; only slots 0
		/// and 1 go into $MTMV2.
		/// </summary>
		private double[] dAxisRate = new double[3];
		/// <summary>
		/// Environment.TickCount value at which the current MovePulse ends; GetGuideStatus reports
		/// guiding until then.
		/// </summary>
		private long nTickCount = 0;

		#region TenStats
		/// <summary>
		/// GetStatus enumerations
		/// </summary>
		public enum TenStat : int
        {
            RA = 0,
            DEC = 1,
            GOTO = 2,
            STATE = 3,
        }
        #endregion

        #region Tcp & Udp 関係
        private delegate void WorkerDelegate(string message);

        // シングルトン（このクラスのオブジェクトを１個にする）
        private static TcpCom clstcp = new TcpCom();

        // インスタンス提供関数
        public static TcpCom GetInstance()
        {
            return clstcp;
        }

        // 通信接続状態
        public bool GetTcpConnectStat()
        {
            // UDP has no session, so the link counts as up; in TCP mode the Client's connected
            // flag is returned.
            if (bUdp)
            {
                return true;
            }
            else
            {
                return (client.m_connected);
            }
        }

        // TCP通信クラスの作成
        public bool tcpConnect()
        {
            client.SetConnectInfo((string)Microsoft.Win32.Registry.GetValue(@"HKEY_CURRENT_USER\Software\ASCOM\Driver\Telescope\GarriRia", "IP Address", null) ?? "192.168.4.1", 60023, 1000, 1000);
            bool bConStat = client.m_connected;
            if (!client.m_connected)
            {
                // Connect runs on a background task, so the value returned is the state before
                // this attempt; a caller sees true only on a later call, after the connection is
                // up.
                new Task(() => { client.Connect(); }).Start();
            }
            return bConStat;
        }

        // TCP通信クローズ
        public void tcpClose()
        {
            client.Disconnect();
        }

        // UDP通信ポートオープン
        public void udpConnect()
        {
            clsudp.udpConnect();
        }

        // UDP通信ポートクローズ
        public void udpClose()
        {
            clsudp.udpClose();
        }

        public void resetWait()
        {
            // Restores both wait counts; nWaitAck 50 is the default of about 0.5 s per SendTcpCmd
            // attempt.
            client.nWait = 100;
            nWaitAck = 50;
        }
		#endregion

		public TcpCom()                                                                         // Constructor
        {
            strVersion = "";            
            bConnect = false;                                                                   // Connection Status
            bConnected = false;                                                                   // Connection Status
            bConnectOld = bConnect;
            strUrl = "";					                                                    // Website URL
            bChkFirme = false;                                                                  // CheckFirmeware
            bBusy = false;                                                                      // Communication busy

            // One slot per direction, all starting expired and off.
            tmMoveStop = new DateTime[4];
            nMoveDir = new byte[4];
            for (int i = 0; i < 4; i++)
            {
                tmMoveStop[i] = DateTime.Now;
                nMoveDir[i] = 0;
            }

            // レジストリよりパラメータを取り込む
            LoadRegistry();

            // Creates a new timer.   
            TimerCallback timerDelegate = new TimerCallback(OnTimer);
            // The first tick fires at once, then every 100 ms on a thread-pool thread, so OnTimer
            // can run alongside caller threads; their sends are ordered only by SendTcpCmd's lock.
            timer = new System.Threading.Timer(timerDelegate, null, 0, 100);
        }

        // Periodically resends the current axis move rates.
        private void OnTimer(object o)
        {
            // Active only after SetPulseSpeed or MoveAxis saw a $MTMV2 echo and set the counter to
            // 0.
            if (nPulsMove >= 0)
            {
                // On the tenth tick, about once a second, both axis rates are resent. Example:
                // after MoveAxis stored 120 and 0, this sends $MTMV2=3.0,120.0000,0.0000. When
                // both rates are zero, this send carries the zeros, and the counter returns to -1,
                // which ends the repeats.
                if (++nPulsMove >= 10)
                {
                    nPulsMove = 0;
                    string cmd = "$MTMV2=3.0,"+string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dAxisRate[0])+","+ string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dAxisRate[1]);
                    SendTcpCmd(cmd, false);
                    if (dAxisRate[0] == 0 && dAxisRate[1] == 0) { nPulsMove = -1; }
                }
            }

            // Turned on once a $MTVER reply has been handled; cycles nGetStat through 4, 3, 2, 1
            // and back to 4.
            if(bMtVer)
            {
                if(--nGetStat <= 0)
                {
                    nGetStat = 4;
                }
            }
        }

		/// <summary>
		/// Expects the reply to split into exactly two parts at '=' and into twelve comma fields.
		/// Field 1 equal to "2" sets the goto flag, fields 8 and 9 become ra and dec, and fields 6
		/// and 7 go to the debug position. If the reply is missing, short or unparsable, the cached
		/// values from the last good reply are returned. The result is true on every path.
		/// </summary>
		public bool GetStatus(out double ra, out double dec, out bool bgoto, out string mode,bool auto)
        {
            string str = SendTcpCmd("$MTSTA?",true);
            string[] splitStr1 = str.Split('=');
            if (splitStr1.Length == 2){ 
                string[] data = splitStr1[1].Split(',');
                if(data.Length==12)
                {
                    try
                    {
                        dbgAz = double.Parse(data[6], CultureInfo.InvariantCulture);
                        dbgAlt = double.Parse(data[7], CultureInfo.InvariantCulture);
                        ram = double.Parse(data[8], CultureInfo.InvariantCulture);
                        decm = double.Parse(data[9], CultureInfo.InvariantCulture);
                        gotom = (data[1].Equals("2")) ? true : false;
                    }
                    catch { }
                }
            }
            ra = ram;
            dec= decm;
            bgoto = gotom;
            mode = "";
            return true;
        }

        /// <summary>
        /// Skipped while bBusy is set; otherwise refreshes the same cached ra, dec and goto fields
        /// as GetStatus, without touching the debug position. The value returned is true on every
        /// path.
        /// </summary>
        public bool GetStatus2()
        {
            bool bRet = false;
            if (bBusy == false)
            {
                string str = SendTcpCmd("$MTSTA?", true);
                string[] splitStr1 = str.Split('=');
                if (splitStr1.Length == 2)
                {
                    string[] data = splitStr1[1].Split(',');
                    if (data.Length == 12)
                    {
                        try
                        {
                            ram = double.Parse(data[8], CultureInfo.InvariantCulture);
                            decm = double.Parse(data[9], CultureInfo.InvariantCulture);
                            gotom = (data[1].Equals("2")) ? true : false;
                            bRet = true;
                        }
                        catch { bRet = false; }
                    }
                }
            }
            bRet = true;
            return bRet;
        }

        // パルスガイド
        public void SetMove(int dir, int msec)
        {
            // Pulses direction dir (0 north, 1 south, 2 east, 3 west, as in Move's argument order)
            // for msec milliseconds; the finally clears bSetMoveBusy even if a call throws.
            bSetMoveBusy = true;
            try
            {
                // Only this direction's stop time changes, so pulses on two directions can
                // overlap.
                tmMoveStop[dir] = DateTime.Now + TimeSpan.FromMilliseconds(msec);
                nMoveDir[dir] = 1;
                bPulseGuiding = true;
                // All four flags are sent together, so starting one direction also resends the
                // state of the others.
                Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);
                // Short pulses are timed here by blocking the caller. Longer ones are only
                // started, leaving their flag set, and this method sends no stop for them.
                if (msec <= 200)
                {
                    System.Threading.Thread.Sleep(msec);
                    for (int i = 0; i < 4; i++)
                    {
                        // The sleep has already used msec, so each stop time is moved back by that
                        // amount and compared again. Example: dir 2 with msec 100 had its stop at
                        // now+100; after the sleep and the shift it lies about 100 ms in the past,
                        // so slot 2 becomes 0 and Move(0,0,0,0) goes out.
                        tmMoveStop[i] -= TimeSpan.FromMilliseconds(msec);
                        nMoveDir[i] = (tmMoveStop[i] > DateTime.Now) ? (byte)1 : (byte)0; ;
                    }
                    Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]); 
                }
                bSetMoveBusy = false;
            }
            finally
            {
                bSetMoveBusy = false;
            }
        }

		/// <summary>
		/// Sends $ALIGN with first argument 3, the coordinates and the name no_name; any reply
		/// containing the text $ALIGN counts as success.
		/// </summary>
		public bool Align(double ra, double dec)
        {
            bool ret = false;
            int al = 3;
            // ra and dec are concatenated with the invariant culture's default double format, with
            // no fixed number of decimals.
            string data= "$ALIGN=" + al + "," + ra.ToString(CultureInfo.InvariantCulture) + "," + dec.ToString(CultureInfo.InvariantCulture) + ",no_name";
            String res = "";
            res = SendTcpCmd(data, false);
            if (res.IndexOf("$ALIGN") >= 0) { ret = true; }

            return ret;
        }

		/// <summary>
		/// Same layout as Align but with $MTTGT; any reply containing $MTTGT counts as accepted.
		/// </summary>
		public bool GotoRaDec(double ra, double dec)
        {
            bool ret = false;
            int al = 3;
			string data = "$MTTGT=" + al + "," + ra.ToString(CultureInfo.InvariantCulture) + "," + dec.ToString(CultureInfo.InvariantCulture) + ",no_name";
			String res = "";
            res = SendTcpCmd(data, false);
            if (res.IndexOf("$MTTGT") >= 0) { ret = true; }

            return ret;
        }

        // Set Radec j2000/now mode.
        public bool SetRadecType(bool j2000)
        {
            // Appends a URL-style query to strUrl and retries up to RETRY times until a reply
            // contains <!--OK-->. Each try goes through SendTcpCmd, which makes up to three UDP
            // attempts of its own, so up to nine sends can occur.
            bool bret = false;
            string str = "setradectype?type=";
            str = str + ((j2000) ? "J2000" : "NOW");
            for (int RetryCnt = 0; RetryCnt < RETRY; RetryCnt++)
            {
                string data = SendTcpCmd(strUrl + str, false);
                if (data.IndexOf("<!--OK-->") >= 0) { bret = true; break; }
            }
            return bret;
        }

        // 適正座標取得
        public bool GetRadecType(ref bool j2000)
        {
            // Answers without asking the mount: J2000 and true on every call.
            bool bRet = true;
            j2000 = true;
            return (bRet);
        }

        // Get Guiding Status
        public bool GetGuideStatus(ref bool guide)
        {
            bool bRet = false;
            // Guiding is derived from timing alone. Example: a 500 ms pulse accepted at tick 1000
            // stores 1500, so this reports guiding until the tick count passes 1500.
            if (nTickCount > Environment.TickCount) guide = true;
			else guide = false;
            bRet = true;

            return (bRet);
        }

        // Get Tracking Status
        public bool GetTrackStatus(ref bool track)
        {
            bool bRet = false;

            // Field 1 of the twelve-field status reply equal to "1" means tracking; any other
            // value, including the "2" that GetStatus treats as goto, gives false. The method
            // returns false only when the reply has the wrong shape.
            track = false;
            string sRes = SendTcpCmd("$MTSTA?", false);
            string[] splitStr1 = sRes.Split('=');
            if (splitStr1.Length == 2)
            {
                string[] data = splitStr1[1].Split(',');
                if (data.Length == 12)
                {
                    try
                    {
                        track = data[1].Equals("1");
                        bRet = true;
                    }
                    catch { bRet = false; }
                }
            }
            return (bRet);
        }

        // Move Tracking Speed
        public bool SetSpeed(int spd)
        {
            bool bret = false;
            // The query is strUrl followed by setspeed?speed=N, so speed 2 appends
            // setspeed?speed=2. Success needs a reply containing <!--OK--> within RETRY tries.
            string str = strUrl + "setspeed" ;
            str = str + "?speed=" + spd.ToString();
            for (int RetryCnt = 0; RetryCnt < RETRY; RetryCnt++)
            {
                string data = SendTcpCmd(str, false);
                if (data.IndexOf("<!--OK-->") >= 0) { bret = true; break; }
            }
            return bret;
        }

        // Moves the scope at the given rate.
        public bool SetPulseSpeed(double dRightAscensionRate, double dDeclinationRate)
        {
            bool bret = false;
            // Dividing by 1/240 multiplies by 240, so a rate of 0.01 is stored as 2.4 and sent as
            // 2.4000.
            const double CsecPerDegree = 1.0 / 240;
            dAxisRate[0] = dRightAscensionRate / CsecPerDegree;
            dAxisRate[1] = dDeclinationRate / CsecPerDegree;
            // Kept for MovePulse, which applies these magnitudes with a sign per direction.
            dRaRate = dAxisRate[0];
            dDecRate = dAxisRate[1];

            string cmd = "$MTMV2=3.0," + string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dAxisRate[0]) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dAxisRate[1]);
            string res = SendTcpCmd(cmd, false);
            // An echoed $MTMV2 also starts OnTimer's resend cycle, so non-zero rates keep being
            // resent about once a second until both are zero.
            if (res.IndexOf("$MTMV2") >= 0){ bret = true; nPulsMove = 0; }

            return bret;
        }   
		
        /// <summary>
        /// Directions 0 and 1 set declination to +dDecRate and -dDecRate; 2 and 3 set right
        /// ascension to -dRaRate and +dRaRate; any other value sends zero rates. The duration goes
        /// out in seconds: ms 500, dir 3 and dRaRate 2.4 give $MTMV1=0.500,2.400,0.000. On an echo,
        /// the end tick is stored for GetGuideStatus.
        /// </summary>
        public bool MovePulse(int dir,int ms)
        {
            bool bret = false;
            double ra = 0, dec = 0;
            switch(dir)
            {
                case 0: dec = dDecRate; break;
                case 1: dec = -dDecRate; break;
                case 2: ra = -dRaRate; break;
                case 3: ra = dRaRate; break;
            }
            string cmd = "$MTMV1=" + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", ms / 1000d) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", ra) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", dec);
            string res = SendTcpCmd(cmd, false);
            if (res.IndexOf("$MTMV1") >= 0) { bret = true; nTickCount = Environment.TickCount + ms; }
            return bret;
        }

        // 指定方向にスルーさせる
        public bool Move(int north, int south, int east, int west)
        {
            bool bret = false;
            // Builds a URL-style query with one 0/1 flag per direction. For example, Move(1,0,0,0)
            // appends move?north=1&south=0&east=0&west=0 to strUrl. It retries until a reply
            // contains <!--OK-->.
            string str = strUrl + "move";
            str = str + "?north=" + (north).ToString();
            str = str + "&south=" + (south).ToString();
            str = str + "&east=" + (east).ToString();
            str = str + "&west=" + (west).ToString();
            for (int RetryCnt = 0; RetryCnt < RETRY; RetryCnt++)
            {
                string data = SendTcpCmd(str, false);
                if (data.IndexOf("<!--OK-->") >= 0) { bret = true; break; }
            }

            return bret;
        }

        // ハンドコントローラーの停止選択に同じ
        public bool Stop()
        {
            bool bret = false;
            // After the stop is echoed, tracking is polled up to three times, 50 ms apart; the
            // result is true once the echo has arrived, whatever the polls report.
            string str = SendTcpCmd("$MTSTP=1", false);
            if (str.IndexOf("$MTSTP") >= 0)
            {
                for (int RetryCnt = 0; RetryCnt < 3; RetryCnt++)
                {
                    bool bTrack = false;
                    GetTrackStatus(ref bTrack);
                    if (bTrack == false) { break; }
                    System.Threading.Thread.Sleep(50);
                }
                bret = true;
            }
            return bret;
        }

        public bool Start()
        {
            // Up to three rounds, each followed by a 50 ms wait: the loop ends as soon as tracking
            // is reported; otherwise it reads the current position and sends a goto to that same
            // ra and dec. bRet becomes true when any such goto is echoed.
            bool bRet = false;
            double ra=0;
            double dec=0;
            bool gt;
            string ss;
            bool bTrack = false;
            for (int RetryCnt = 0; RetryCnt < 3; RetryCnt++)
            {
                GetTrackStatus(ref bTrack);
                if (bTrack) break;
                if (GetStatus(out ra, out dec, out gt, out ss, false))
                {
					if (GotoRaDec(ra, dec))
					{
						bRet = true;
					}
				}
                System.Threading.Thread.Sleep(50);
            }
            return bRet;
        }

        // ハンドコントローラーの原点位置選択に同じ
        public bool Home()
        {
            bool bret = false;
            int al = 1;
            // Fixed target with first argument 1, the values 270.0 and 0.0, and the name home;
            // Park uses the same layout with argument 2 and the stored park position.
            string data = "$MTTGT=" + al +",270.0,0.0,home";
            String res = "";
            res = SendTcpCmd(data, false);
            if (res.IndexOf("$MTTGT") >= 0) { bret = true; }

            return bret;
        }

		// 設置場所設定
		public bool SetPlace(Double longitude,Double latitude,Double timezone)
        {
            bool bret = false;
            // Longitude and latitude are sent with three decimals and the time zone with one or
            // two. For example, 139.25, 35.5 and 9 become $SYLOC=139.250,35.500,9.0. The cached
            // site values change only when the reply begins with $SYLOC and carries three fields.
            string str = "$SYLOC=" + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", longitude) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", latitude) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.0#}", timezone);
            String res = SendTcpCmd(str, false);
            string[] cmdres1 = res.Split('=');
            if (cmdres1.Length==2 && cmdres1[0].IndexOf("$SYLOC")==0)
            {
                string[] tms = cmdres1[1].Split(',');
                if (tms.Length == 3) { dLongitude = longitude; dLatitude = latitude; dTimeZone = timezone; bret = true; }
            }

            return bret;
        }

        // 設置場所取得
        public bool GetPlace(out Double longitude,out Double latitude,out Double timezone)
        {
            bool bRet = false;
            // All three outputs stay zero, and the result is false, when the reply is missing or
            // has another name or shape.
            longitude = 0;
            latitude = 0;
            timezone = 0;
            String res = SendTcpCmd("$SYLOC?", false);
            string[] cmdres1 = res.Split('=');
            if (cmdres1.Length == 2 && cmdres1[0].IndexOf("$SYLOC") == 0)
            {
                string[] tms = cmdres1[1].Split(',');
                // The time zone is cut to a whole number before it is returned and cached, so a
                // reply of 5.75 gives 5. Non-numeric fields throw FormatException out of this
                // method.
                if (tms.Length == 3) { longitude = double.Parse(tms[0], CultureInfo.InvariantCulture); latitude = double.Parse(tms[1], CultureInfo.InvariantCulture); timezone = (int)double.Parse(tms[2], CultureInfo.InvariantCulture); dLongitude = longitude; dLatitude = latitude; dTimeZone = timezone; bRet = true; }
            }
            return (bRet);
        }

        // 時刻設定
        public bool SetTime(DateTime tm)
        {
            bool bret = false;
            // Components are sent unpadded and as given, with no time-zone conversion; a time of
            // 2:05:09 ends the command with 2,5,9.
            string str = "$SYLTM=" + tm.Year + "," + tm.Month + "," + tm.Day + "," + tm.Hour + "," + tm.Minute + "," + tm.Second;
            String res = SendTcpCmd(str, false);
            string[] cmdres1 = res.Split('=');
            if (cmdres1.Length == 2 && cmdres1[0].IndexOf("$SYLTM") == 0)
            {
                string[] tms = cmdres1[1].Split(',');
                if (tms.Length == 6)
                {
                    int Year = int.Parse(tms[0]);
                    int Month = int.Parse(tms[1]);
                    int Day = int.Parse(tms[2]);
                    int Hour = int.Parse(tms[3]);
                    int Minute = int.Parse(tms[4]);
                    // Fractional seconds are truncated. The set counts as good only if the echoed
                    // time lies within TIMEOVER seconds of tm: sending :00 and getting back :03.7
                    // gives a 3 s difference, which passes.
                    int Second = (int)float.Parse(tms[5], CultureInfo.InvariantCulture);
                    DateTime tmres = new DateTime(Year, Month, Day, Hour, Minute, Second);
                    TimeSpan sa = tm - tmres;
                    if (Math.Abs(sa.TotalSeconds) < TIMEOVER) { bret = true; }
                }
            }
            return bret;
        }

        // 時刻取得
        public bool GetTime(ref DateTime tm)
        {
            bool bRet = false;
            String res = SendTcpCmd("$SYLTM?", false);
            string[] cmdres1 = res.Split('=');
            if (cmdres1.Length == 2 && cmdres1[0].IndexOf("$SYLTM") == 0)
            {
                string[] tms = cmdres1[1].Split(',');
                if (tms.Length == 6)
                {
                    int Year = int.Parse(tms[0]);
                    int Month = int.Parse(tms[1]);
                    int Day = int.Parse(tms[2]);
                    int Hour = int.Parse(tms[3]);
                    int Minute = int.Parse(tms[4]);
                    int Second = (int)float.Parse(tms[5], CultureInfo.InvariantCulture);
                    // A seconds value of 60 is lowered to 59, because DateTime accepts only 0 to
                    // 59 and would throw.
                    if (Second >= 60) Second--;
                    tm = new DateTime(Year, Month, Day, Hour, Minute, Second);
                    bRet = true;
                }
            }
            return (bRet);
        }

        // ファームウェアのバージョンを取得
        public bool GetFirmewareVersion(ref int ver)
        {
            bool bRet = false;
            ver = 0;
            String res = SendTcpCmd("$SYVER?", false);
            string[] cmdres1 = res.Split('=');
            if (cmdres1.Length == 2 && cmdres1[0].IndexOf("$SYVER") == 0)
            {
                try
                {
                    // The version text is multiplied by 100 and truncated, so 1.5 gives 150; text
                    // that does not parse leaves ver at 0 and returns false.
                    ver =(int)( double.Parse(cmdres1[1], CultureInfo.InvariantCulture) * 100);
                    bRet = true;
                }
                catch 
                {
                    ver = 0;
                }
            }
            return (bRet);
        }

        public bool GetMountCode(ref int code)
        {
            bool bRet = false;
            // The code is -1 when the reply is missing or not $MTMDL, and 0 when its first field
            // is not an integer. In every case the value is also stored in nMountModel and logged.
            code = -1;
            String res = SendTcpCmd("$MTMDL?", false);
            string[] cmdres1 = res.Split('=');
            if (cmdres1.Length == 2 && cmdres1[0].IndexOf("$MTMDL") == 0)
            {
                try
                {
                    code = int.Parse(cmdres1[1].Split(',')[0] );
                    bRet = true;
                }
                catch
                {
                    code = 0;
                }
            }
            nMountModel = code;
            SysLog.WriteLog(0, "GetMountCode", "nMountModel:" + nMountModel.ToString());
            return (bRet);
        }

        /// <summary>
        /// Sends the command, then uses the reply's name before '=' to choose which fields to
        /// update. A reply that does not split into exactly two parts ends the attempts at once; a
        /// handled name ends them after parsing; an unhandled name leads to another attempt, up to
        /// RETRY. True only when a handled reply parsed; a $MTPSL reply stops with false.
        /// </summary>
        public bool sendCommand(string sendCommand)
        {
            bool bRet = false;
            // コマンドを送信してレスポンスを受信する
            for (int RetryCnt = 0; RetryCnt < RETRY; RetryCnt++)
            {
                SysLog.WriteLog(0, "sendCommand", "Tx"+RetryCnt+ ": " + MaskSecret(sendCommand));
                string data = SendTcpCmd(sendCommand, false);
                string[] tmpStr = data.Split('=');
                if (tmpStr.Length != 2) { break; }
                SysLog.WriteLog(0, "sendCommand", "Rx" + RetryCnt + ": " + MaskSecret(sendCommand));

                if (tmpStr[0].Equals("$SYVER"))
                {
                    try
                    {
                        dWluVersion = double.Parse(tmpStr[1], CultureInfo.InvariantCulture);
                        bRet = true;
                    }
                    catch
                    {
                        dWluVersion = 0;
                    }
                    break;
                }
                // レスポンスの解析
                if (tmpStr[0].Equals("$MTMDL"))
                {
                    // $MTMDL needs exactly three fields: the model code and the two nGtMxSpeed
                    // entries. Any other count, or a non-integer, leaves nMountModel at 0 and the
                    // result false.
                    string[] Data = tmpStr[1].Split(',');
                    if (Data.Length == 3)
                    {
                        try
                        {
                            nMountModel = int.Parse(Data[0]);
                            nGtMxSpeed[0] = int.Parse(Data[1]);
                            nGtMxSpeed[1] = int.Parse(Data[2]);
                            bRet = true;
                        }
                        catch
                        {
                            nMountModel = 0;
                        }
                        break;
                    }
                    nMountModel = 0;
                    break;
                }
                if (tmpStr[0].Equals("$ALLST"))
                {
                    // Only the first field is used; a non-integer there throws FormatException out
                    // of this method rather than returning false.
                    string[] arr = tmpStr[1].Split(',');
                    if (arr.Length < 1) { break; }
                    nAlign = int.Parse(arr[0]);
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$WFSID"))
                {
                    sWfSsid = tmpStr[1];
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$WFPWD"))
                {
                    // The password text is stored as received; only the log lines are masked,
                    // through MaskSecret.
                    sWfPassword = tmpStr[1];
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$WFCHN"))
                {
                    // $WFCHN, $MTGTS and $MTPWR parse without a try, so a non-numeric value throws
                    // to the caller.
                    nWfChanel = int.Parse(tmpStr[1]);
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$MTCOM"))
                {
                    string[] arr = tmpStr[1].Split(',');
                    if (arr.Length != 2) { break; }
                    try
                    {
                        nMoOver2 = int.Parse(arr[0]);
                        // The second field is signed: its sign picks bMoEast and its magnitude
                        // goes to nMoGoto. For example, 90,-90 gives nMoOver2 90, bMoEast false
                        // and nMoGoto 90, which is one of the two shapes SetPierSide sends.
                        int ew = int.Parse(arr[1]);
                        if (ew >= 0)
                        {
                            bMoEast = true;
                            nMoGoto = ew;
                        }
                        else
                        {
                            bMoEast = false;
                            nMoGoto = -ew;
                        }
                        bRet = true;
                    }
                    catch { }
                    break;
                }
                if (tmpStr[0].Equals("$MTBLC"))
                {
                    string[] arr = tmpStr[1].Split(',');
                    if (arr.Length != 2) { break; }
                    try
                    {
                        nBkRa = int.Parse(arr[0]);
                        nBkDec = int.Parse(arr[1]);
                        bRet = true;
                    }
                    catch { }
                    break;
                }
                if (tmpStr[0].Equals("$MTGTS"))
                {
                    nGtSpeed = int.Parse(tmpStr[1]);
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$MTPWR"))
                {
                    nMtPower = int.Parse(tmpStr[1]);
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$MTAGS"))
                {
                    string[] arr = tmpStr[1].Split(',');
                    if (arr.Length != 2) { break; }
                    try
                    {
                        dAtRa = float.Parse(arr[0], CultureInfo.InvariantCulture);
                        dAtDec = float.Parse(arr[1], CultureInfo.InvariantCulture);
                        bRet = true;
                    }
                    catch { }
                    break;
                }
                if (tmpStr[0].Equals("$MTPSL"))
                {
                    break;
                }
                if (tmpStr[0].Equals("$SYLED"))
                {
                    string[] arr = tmpStr[1].Split(',');
                    if (arr.Length != 2) { break; }
                    try
                    {
                        nMtLedLevel = int.Parse(arr[0]); 
                        nMtLedTime = int.Parse(arr[1]);
                        bRet = true;
                    }
                    catch { 
                    }
                    break;
                }
                if (tmpStr[0].Equals("$MTVER"))
                {
                    // Besides storing the mount firmware value, this arms OnTimer's nGetStat
                    // countdown; a non-numeric value throws before bMtVer is set.
                    dFvMount = float.Parse(tmpStr[1], CultureInfo.InvariantCulture);
                    bMtVer = true;
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$MTTYP"))
                {
                    // Only the exact text 1 sets bMtPolarSet.
                    bMtPolarSet = tmpStr[1].Equals("1");
                    bRet = true;
                    break;
                }
                if (tmpStr[0].Equals("$MTINI")){
                    bRet = true;
                    break;
                }
            }
            // Failures are logged with the masked command.
            if (!bRet) { SysLog.WriteLog(0, "sendCommand", "error: " + MaskSecret(sendCommand) + "!!!!!!!!!!!!!!!!!!!!!!!"); }
            return bRet;
        }

        public PierSide CalcSideOfPier(double ra, double dec)
        {
            ASCOM.DeviceInterface.PierSide ret = PierSide.pierUnknown;
            // Sends $MTCPI? with first argument 3 and four-decimal coordinates. Reply values -1, 0
            // and 1 map to unknown, east and west; any other integer leaves unknown, as do NG and
            // replies with another name. Non-integer text throws FormatException.
            string cmd = "$MTCPI?3," + string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", ra) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dec);
            string res = SendTcpCmd(cmd, false);
            string[] tmpStr = res.Split('=');
            if (tmpStr.Length == 2)
            {
                if (tmpStr[0].Equals("$MTCPI") && !tmpStr[1].Equals("NG"))
                {
                    int val = int.Parse(tmpStr[1]);
                    switch (val)
                    {
                        case -1: ret = PierSide.pierUnknown; break;
                        case 0: ret = PierSide.pierEast; break;
                        case 1: ret = PierSide.pierWest; break;
                    }
                }
                else
                {
                    ret = PierSide.pierUnknown;
                }
            }

            return ret;
        }  

        // 親軸位置取得
        public PierSide GetPierSide()
        {
            double ra=0, dec=0;
            bool bgoto;
            string s;
            // Takes GetStatus's position, which may be cached from an earlier reply if this query
            // fails, and asks the mount to classify it. The log labels every result other than
            // pierEast as pierWest, pierUnknown included.
            GetStatus(out ra, out dec, out bgoto,out s,false);
            ASCOM.DeviceInterface.PierSide ret = CalcSideOfPier(ra,dec);
            string strPosture = (ret == ASCOM.DeviceInterface.PierSide.pierEast) ? " pierEast" : " pierWest";
            SysLog.WriteLog(0, "GetPierSide", " ra:"+ra+" dec:"+dec+ strPosture+ " Az:"+dbgAz+" Alt:"+dbgAlt);
            return ret;
        }

        // 親軸位置指定
        public bool SetPierSide(PierSide pier)
        {
            bool bret = false;
            string cmd;
            // pierEast sends 90,90 and every other value, pierUnknown included, sends 90,-90.
            // Success needs only a reply with two comma fields after '='; the reply's name is not
            // checked.
            if (pier == PierSide.pierEast)
            {
                 cmd = "$MTCOM=90,90";
            }
            else
            {
                 cmd = "$MTCOM=90,-90";
            }
            string res = SendTcpCmd(cmd, false);
            string[] str = res.Split('=');
            if (str.Length == 2)
            {
                string[] str1 = str[1].Split(',');
                if (str1.Length == 2)
                {
                    bret = true;
                }
            }

            return bret;
        }

        // 自転速度指定
        public bool MoveAxis(ASCOM.DeviceInterface.TelescopeAxes axis, double rate)
        {
            bool bret = false;

			const double CsecPerDegree = 1.0 / 240;
			// Only this axis's slot changes, and the stored rate of the other axis is sent with
			// it; a rate of 0.5 is stored as 120. A tertiary-axis rate lands in slot 2, which the
			// command does not include.
			dAxisRate[(int)axis] = rate / CsecPerDegree;

			string cmd = "$MTMV2=3.0," + string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dAxisRate[0]) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.0000}", dAxisRate[1]);
			string res = SendTcpCmd(cmd, false);
            // Starts or restarts OnTimer's resend cycle; with both rates zero, the timer sends the
            // zeros once more and then stops repeating.
            if (res.IndexOf("$MTMV2") >= 0) { bret = true; nPulsMove = 0; }
            else
            {
                SysLog.WriteLog(0, "MoveAxis Error", cmd+ " → "+ res);
            }

            return bret;
        }
		
        // フィールド位置の指定
        public bool SetPark()
        {
            // Takes fields 6 and 7 of the status reply as the park azimuth and altitude; on
            // failure the earlier target stays.
            bool bRet = false;
            string sRes = SendTcpCmd("$MTSTA?", false);
            string[] splitStr1 = sRes.Split('=');
            if (splitStr1.Length == 2)
            {
                string[] data = splitStr1[1].Split(',');
                if (data.Length == 12)
                {
                    try
                    {
                        dParkAz = double.Parse(data[6], CultureInfo.InvariantCulture);
                        dParkAlt = double.Parse(data[7], CultureInfo.InvariantCulture);
                        bRet = true;
                    }
                    catch { bRet = false; }
                }
            }
            return (bRet);
        }

        // フィールド位置へ移動
        public bool Park()
        {
            bool bret = false;
            
            // bPark is cleared before the goto and set to true afterwards, whether or not the
            // mount echoed $MTTGT; the return value carries the echo result.
            bPark = false;

            int al = 2;
            string data = "$MTTGT=" + al + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", dParkAz) + "," + string.Format(CultureInfo.InvariantCulture, "{0:0.000}", dParkAlt)+",no_name";
            
            String res = "";
            res = SendTcpCmd(data, false);
            if (res.IndexOf("$MTTGT") >= 0) { bret = true; }
            bPark = true;
            return bret;
        }

        public bool UnPark()
        {
            // Only clears the local flag; nothing is sent to the mount.
            bool bRet = true;            
            bPark = false;
            return (bRet);
        }

        /// <summary>
        /// Uses the same twelve-field parse as SetPark and returns field 6 as az and field 7 as
        /// alt; both are zero and the result false when the reply does not fit.
        /// </summary>
        public bool GetAltAz(out Double alt,out Double az)
        {
            bool bRet = false;
            alt = 0;
            az = 0;
            string sRes = SendTcpCmd("$MTSTA?", false);
            string[] splitStr1 = sRes.Split('=');
            if (splitStr1.Length == 2)
            {
                string[] data = splitStr1[1].Split(',');
                if (data.Length == 12)
                {
                    try
                    {
                        az = double.Parse(data[6], CultureInfo.InvariantCulture);
                        alt = double.Parse(data[7], CultureInfo.InvariantCulture);
                        bRet = true;
                    }
                    catch { bRet = false; }
                }
            }
            return (bRet);
        }

		// Load the setting values from the registry
		#region Registry
		public void LoadRegistry()
        {
            Microsoft.Win32.RegistryKey rKey;
            // Opened read-only. When the key is missing nothing changes, so the fields keep their
            // initializers or constructor values (strUrl stays empty, for example); the per-value
            // defaults apply only when the key exists.
            rKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegPath, false);
            if (rKey != null)
            {
                try
                {
                    strUrl = (string)rKey.GetValue("Url", "http://169.254.0.2/");
                    // SaveLog must be a DWORD; a value of another type makes this cast throw, and
                    // the catch then leaves this setting and every later one unchanged.
                    int val = (int)rKey.GetValue("SaveLog", 0);
                    // Booleans are read as the text True or False, which is what SaveRegistry
                    // writes when it passes a bool to SetValue.
                    string sChkFm = (string)rKey.GetValue("CheckFirmeware", "False");
                    bChkFirme = ((sChkFm == "True") ? true : false);
                    bSaveLog = (val == 1) ? true : false;
                    string sInit = (string)rKey.GetValue("InitOff", "False");
                    bInitOff = ((sInit == "True") ? true : false);
                    strLongi[0]= (string)rKey.GetValue("Longitude0", "139");
                    strLongi[1]= (string)rKey.GetValue("Longitude1", "30");
                    strLongi[2]= (string)rKey.GetValue("Longitude2", "20.0");
                    strLati[0]= (string)rKey.GetValue("Latitude0", "35");
                    strLati[1]= (string)rKey.GetValue("Latitude1", "15");
                    strLati[2]= (string)rKey.GetValue("Latitude2", "30.0");
                    strTimeZone = (string)rKey.GetValue("TimeZone", "9.0");
                }
                catch { }
                rKey.Close();
             }
        }

        // Save the setting values to the registry
        public void SaveRegistry()
        {
            Microsoft.Win32.RegistryKey rKey;
            // CreateSubKey opens the key or creates it. The two booleans are stored as the strings
            // True/False and SaveLog as a DWORD, the shapes LoadRegistry expects. A failing write
            // skips the remaining values, but the key is still closed.
            rKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegPath);
            try
            {
                rKey.SetValue("Url", strUrl);
                int val = (bSaveLog) ? 1 : 0;
                rKey.SetValue("SaveLog", val, Microsoft.Win32.RegistryValueKind.DWord);
                rKey.SetValue("CheckFirmeware", bChkFirme);
                rKey.SetValue("InitOff", bInitOff);
                rKey.SetValue("Longitude0", strLongi[0]);
                rKey.SetValue("Longitude1", strLongi[1]);
                rKey.SetValue("Longitude2", strLongi[2]);
                rKey.SetValue("Latitude0", strLati[0]);
                rKey.SetValue("Latitude1", strLati[1]);
                rKey.SetValue("Latitude2", strLati[2]);
                rKey.SetValue("TimeZone", strTimeZone);
            }
            catch { }
            rKey.Close();
        }
        #endregion

        // Send the commands to unit by UDP or TCP
        public void SendCmd(string cmd)
        {
            // Commands of six characters or fewer are not sent; instead the UDP receive flag is
            // raised, so a following ReciveData in UDP mode returns whatever strRxData already
            // holds. The limit differs from SendTcpCmd's: a six-character command is dropped here
            // but sent there.
            if (cmd.Length <= 6) { clsudp.bRxReady = true;  SysLog.WriteLog(0, "SendCmd_0", "(cmd.Length < 6): " + cmd); return; }
            if (bUdp)
            {
                // The port is opened before each send; ReciveData closes it after taking a reply.
                clsudp.udpConnect();
                clsudp.sendCommand(cmd + "\r\n");
            }
            else
            {
                // In TCP mode, while disconnected, the command is dropped without notice;
                // reconnecting is started from ReciveData.
                if(client.m_connected)
                {
                    client.Send(Encoding.ASCII.GetBytes(cmd + "\r\n"));

                }
            }
            
        }

        // Receive the data from unit
        public string ReciveData(int wait)
        {
            string retdata = "";

            // Makes one Receive of at most 1024 bytes with the given wait. NUL padding from the
            // unused buffer is trimmed and the text is cut at the first CRLF, so $SYVER=1.5
            // followed by CRLF returns $SYVER=1.5. A receive error replaces any data with an empty
            // string.
            byte[] data = new byte[1024];

            if (bUdp)
            {
                if (clsudp.bRxReady)
                {
                    retdata = clsudp.strRxData;
                    clsudp.bRxReady = false;
                    clsudp.udpClose();
                }
                else
                {
                    retdata = "";
                }
            }
            else
            {
                if (client.m_connected)
                {
                    int resultBytes = client.Receive(data,wait);
                    if (resultBytes > 0)
                    {
                        char[] dmy = { '\0' };
                        string result0 = (Encoding.ASCII.GetString(data)).Trim(dmy);
                        int cr = result0.IndexOf("\r\n");
                        retdata = (cr >= 0) ? result0.Substring(0, cr) : result0;
                    }
                    if (client.m_recive_err)
                    {
                        retdata = "";
                    }
                }
                else
                {
                    // Not connected: starts a background reconnect through tcpConnect and returns
                    // empty for this call.
                    tcpConnect();
                }
            }
            return (retdata);
        }

        // Send the command by UDP and return the response
        public string SendTcpCmd(string cmd, bool bAuto = false)
        {
            string strRet = "";
            // Commands shorter than six characters get an empty reply. Otherwise, under syncLock,
            // each of up to RETRY attempts opens the UDP port, sends the command with CRLF, and
            // polls bRxReady every 10 ms up to nWaitAck times. With the defaults one attempt waits
            // about 0.5 s, so a silent mount costs about 1.5 s. A failed attempt closes the port,
            // and the next attempt reopens it.
            if (cmd.Length < 6)
            {
                SysLog.WriteLog(0, "SendTcpCmd", "(cmd.Length < 6): " + cmd);
                return strRet;
            }
            lock (syncLock)
            {
                SysLog.WriteLog(0, "SendTcpCmd", "Lock ON : " + MaskSecret(cmd));;

                for (int retry = 0; retry < RETRY; retry++)
                {
                    clsudp.udpConnect();
                    clsudp.sendCommand(cmd + "\r\n");
                    for (int n = 0; n < nWaitAck; n++)
                    {
                        if (clsudp.bRxReady)
                        {
                            SysLog.WriteLog(0, "SendTcpCmd", "bRxReady: True");
                            break;
                        }
                        System.Threading.Thread.Sleep(10);
                    }
                    if (clsudp.bRxReady)
                    {
                        // The reply is returned as received; its name is not compared with the
                        // command that was sent.
                        strRet = clsudp.strRxData;
                        clsudp.bRxReady = false;
                        SysLog.WriteLog(0, "SendTcpCmd", "Rx> " + MaskSecret(strRet));
                        break;
                    } 
                    else
                    {
                        strRet = "";
                        clsudp.udpClose();
                    }
                }
            }
            SysLog.WriteLog(0, "SendTcpCmd", "Lock OFF: " + MaskSecret(strRet));
            return strRet;
        }

        /// <summary>
        /// Takes the same lock as SendTcpCmd but hands each attempt to SendTcpCommand, which
        /// follows bUdp, and stops at the first non-empty reply.
        /// </summary>
        public string SendTcpCmd_2(string cmd, bool bAuto)
        {
            string retdata = "";
            if(cmd.Length < 6)
            {
                SysLog.WriteLog(0, "SendTcpCmd", "(cmd.Length < 6): " + cmd);
                return retdata;
            }
            lock (syncLock)
            {
                SysLog.WriteLog(0, "SendTcpCmd", "On　 Lock: " + MaskSecret(cmd));;
                for (int retry = 0; retry < RETRY; retry++)
                {
                    retdata = SendTcpCommand(cmd, bAuto);
                    if (!retdata.Equals("")) { break; }
                }
                if (!retdata.Equals("")) { SysLog.WriteLog(0, "SendTcpCmd", "Rx: " + MaskSecret(retdata)); }
                SysLog.WriteLog(0, "SendTcpCmd", "Off Lock: " + MaskSecret(retdata));
                bLockBusy = false;
            }
            return retdata;
        }

        /// <summary>
        /// Waits up to TIMEOVER seconds for bBusy to clear, pumping Windows messages every 50 ms;
        /// if it is still set, the method returns empty without sending. Otherwise it takes bBusy
        /// and does one exchange: in UDP mode it reuses an open port, polls nWaitAck times at 10
        /// ms, and closes the port only when no reply came; in TCP mode tcptxrx does the exchange
        /// and clears bBusy itself.
        /// </summary>
        public string SendTcpCommand(string cmd, bool bAuto)
        {
            bAuto = false;
            string retdata = "";

            if (bBusy && bAuto)
            {
                SysLog.WriteLog(0, "SendTcpCmd", "Status Check returned by busy");
                return retdata;
            }
            
            DateTime tmOver = DateTime.Now.AddSeconds(TIMEOVER);
            while (bBusy)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
                if (DateTime.Now > tmOver) { SysLog.WriteLog(0, "SendTcpCmd", "Cannot transmit by Busy " + MaskSecret(cmd)); break; }
            }
            if (!bAuto) { SysLog.WriteLog(0, "SendTcpCmd", "Tx> " + (bUdp ? "U " : "T ") + MaskSecret(cmd)); }
           
            if (!bBusy)
            {
                bBusy = true;
                if (bUdp)
                {
                    if (!clsudp.checkUdp()) { clsudp.udpConnect(); }
                    clsudp.sendCommand(cmd + "\r\n");
                    for (int n = 0; n < nWaitAck; n++)
                    {
                        if (clsudp.bRxReady) { break; }
                        System.Threading.Thread.Sleep(10);
                        Application.DoEvents();
                    }
                    if (clsudp.bRxReady)
                    {
                        retdata = clsudp.strRxData;
                        clsudp.bRxReady = false;
                        SysLog.WriteLog(0, "SendTcpCmd", "Rx> " + MaskSecret(retdata));
                    }
                    else 
                    {

                        retdata = "";
                        clsudp.udpClose(); 
                    }
                    bBusy = false;
                }
                else { retdata = tcptxrx(cmd, bBusy); }
            }
            return retdata;
        }

        // Send the commands to unit by TCP
        private string tcptxrx(string cmd, bool bAuto)
        {
            string retdata = "";
            try
            {
                // Sends with CRLF, then makes one Receive of at most 1024 bytes with a wait of
                // 500. The reply is cut at the first CRLF; one without CRLF makes Substring throw,
                // and the catch turns that into an empty result and a log line. The finally clears
                // bBusy on every path, the reconnect branch included.
                if (client.m_connected)
                {
                    client.Send(Encoding.ASCII.GetBytes(cmd + "\r\n"));
                    byte[] data = new byte[1024];
                    int resultBytes = client.Receive(data, 500);
                    if (resultBytes > 0)
                    {
                        char[] dmy = { '\0' };
                        string result0 = (Encoding.ASCII.GetString(data)).Trim(dmy);
                        if (!bAuto) { SysLog.WriteLog(0, "SendTcpCmd", "Rx> " + MaskSecret(result0)); }
                        int cr = result0.IndexOf("\r\n");
                        retdata = result0.Substring(0, cr);
                    }
                    else if (client.m_recive_err)
                    {
                        retdata = "";
                    }
                }
                else {
                    tcpConnect();
                }
            }
            catch {
                retdata = "";
                SysLog.WriteLog(0, "SendTcpCmd", "Not Recive!");
            }
            finally
            {
                bBusy = false;
            }
            return retdata;
        }

        // Hides the Wi-Fi password in log output
        private static string MaskSecret(string s)
        {
            // Replaces only text that starts exactly with $WFPWD=, which covers both the outgoing
            // command and its echoed reply; null passes through unchanged.
            if (s != null && s.StartsWith("$WFPWD=")) { return "$WFPWD=***"; }
            return s;
        }
    }
}
