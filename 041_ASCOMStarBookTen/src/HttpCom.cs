/*
 * Drives a mount controller over HTTP. Each public command builds a GET URL from strUrl plus a
 * command name and query string, sends it through SendHttpCmd, and scans the reply text for
 * "<!--OK-->" or for KEY=value pairs cut out at fixed lengths. Most commands retry up to RETRY
 * times. A 100 ms timer runs OnTimer, which ends timed moves that SetMove started and, on the tick
 * where bConnect turns true, sends Start and reads the mount code. SendHttpCmd holds syncLock for
 * every request, so timer-thread and caller-thread requests never run at the same time.
 * LoadRegistry fills the settings in the constructor before the timer starts.
 */
using System;
using System.Text;
using System.Net;
using System.IO;
using System.Globalization;
using System.Threading;
using Microsoft.Win32;

namespace ASCOM.StarBookTen
{
    public class HttpCom
    {
        /// <summary>
        /// Kept in a field so the System.Threading.Timer stays referenced, and keeps firing, for as
        /// long as this object lives.
        /// </summary>
        Timer timer;

        /// <summary>
        /// Command names are appended to this with no separator, so it has to end with the path
        /// separator. While it is empty, OnTimer does nothing.
        /// </summary>
        public string strUrl;
        public bool bSaveLog;
        public bool bInitOff;
        public string strVersion;
        /// <summary>
        /// Connection state requested by the caller. OnTimer reads it, and the only thing it does
        /// is mirror it into bConnected.
        /// </summary>
        public volatile bool bConnect;
        public volatile bool bConnected;
        /// <summary>
        /// Value of bConnect from the previous timer tick, used to detect the false-to-true edge.
        /// </summary>
        private volatile bool bConnectOld;
        public bool bChkFirme;
        /// <summary>
        /// Set only when Park or UnPark gets an OK reply; a failed call leaves it unchanged.
        /// </summary>
        public volatile bool bPark;
        /// <summary>
        /// Re-entry guard for OnTimer. A tick can outlast the 100 ms period because each request
        /// may wait up to 3 s, and Timer callbacks run on pool threads that can overlap.
        /// </summary>
        private bool bBusy;
        public bool bPulseGuiding;
        /// <summary>
        /// Per-direction stop times and 0/1 flags, indexed 0 to 3 in the order north, south, east,
        /// west used by Move.
        /// </summary>
        private DateTime[] tmMoveStop;
        private byte[] nMoveDir;
        /// <summary>
        /// Set by SetMove while it rewrites tmMoveStop and nMoveDir, so that OnTimer skips its
        /// expiry check during that time.
        /// </summary>
        private bool bSetMoveBusy;

        /// <summary>
        /// Stays -1000 until GetMountCode runs. After that it holds the parsed code, or -1 when the
        /// read failed.
        /// </summary>
        public int nMountCode = -1000;

        /// <summary>
        /// Shared by every SendHttpCmd call so that only one request is in flight at a time.
        /// </summary>
        private readonly object syncLock = new object();

        /// <summary>
        /// Selects which field GetStatus(TenStat, out double) returns from one status fetch.
        /// </summary>
        public enum TenStat
        {
            RA = 0,
            DEC,
            GOTO,
            STATE,
        }

        private object lockObj = new object();

        private delegate void WorkerDelegate(string message);

        /// <summary>
        /// Number of attempts made by the commands that retry. Each attempt can take up to the 3 s
        /// request timeout, so a command that fails every time can block for about 9 s, plus any
        /// wait for syncLock.
        /// </summary>
        private const int RETRY = 3;
        private const double TIMEOVER = 5;

        /// <summary>
        /// Creates the timer last because it first fires with zero delay and reads the arrays and
        /// the registry settings set up above. A missing registry key leaves strUrl empty, so the
        /// timer stays idle.
        /// </summary>
        public HttpCom()
        {
            strVersion = "";
            bConnect = false;
            bConnected = false;
            bConnectOld = bConnect;
            strUrl = "";
            bChkFirme = false;
            bBusy = false;

            tmMoveStop = new DateTime[4];
            nMoveDir = new byte[4];
            for (int i = 0; i < 4; i++)
            {
                tmMoveStop[i] = DateTime.Now;
                nMoveDir[i] = 0;
            }

            LoadRegistry();

            TimerCallback callback = new TimerCallback(OnTimer);
            timer = new Timer(callback, null, 0, 100);
        }
        private void OnTimer(object o)
        {
            if (!bBusy)
            {
                bBusy = true;
                if (strUrl != "")
                {
                    // Expiry handling is skipped for any tick that lands while SetMove is running.
                    if (!bSetMoveBusy)
                    {
                        bool bChange = false;
                        // Clears each direction whose stop time has passed. For example, with east
                        // on and its stop time 50 ms in the past, nMoveDir[2] becomes 0 and
                        // bChange is set.
                        for (int j = 0; j < 4; j++)
                        {
                            if (nMoveDir[j] > 0)
                            {
                                if (tmMoveStop[j] <= DateTime.Now)
                                {
                                    nMoveDir[j] = 0;
                                    bChange = true;
                                }
                            }
                        }
                        if (bChange)
                        {
                            // Sends the whole direction set again, so directions that are still
                            // active stay on while the expired ones turn off.
                            Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);
                            if (nMoveDir[0] == 0 && nMoveDir[1] == 0 && nMoveDir[2] == 0 && nMoveDir[3] == 0)
                            {
                                // Cleared only once every direction has expired, not when just one
                                // of them ends.
                                bPulseGuiding = false;
                            }
                        }
                    }

                    if (bConnect)
                    {
                        // Runs only on the tick where bConnect has gone from false to true.
                        // GetMountCode stores the code in nMountCode itself, so the local variable
                        // is not used afterwards.
                        if (bConnectOld == false && bConnect == true)
                        {
                            Start();
                            int mountCode = 0;
                            GetMountCode(ref mountCode);
                        }
                        // Reported as connected whether or not Start got an OK reply.
                        bConnected = true;
                    }
                    else
                    {
                        bConnected = false;
                    }
                    // Remembered for the edge test on the next tick.
                    bConnectOld = bConnect;

                }
                bBusy = false;
            }
        }

        /// <summary>
        /// Turns direction dir (0 to 3) on for msec milliseconds. Moves longer than 200 ms return
        /// at once, and OnTimer turns them off within about one 100 ms tick after they expire.
        /// Shorter moves are ended here by sleeping. Example: SetMove(2, 150) sets east's stop time
        /// to now+150 ms, sends Move(0,0,1,0), sleeps 150 ms, then moves the stop time back so it
        /// is already past, recomputes every flag and sends Move with east off.
        /// </summary>
        public void SetMove(int dir, int msec)
        {
            // Keeps OnTimer from clearing or resending flags between the stop-time update and the
            // Move call.
            bSetMoveBusy = true;
            try
            {
                tmMoveStop[dir] = (DateTime.Now + TimeSpan.FromMilliseconds(msec));
                nMoveDir[dir] = 1;
                bPulseGuiding = true;
                Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);
                if (msec <= 200)
                {
                    System.Threading.Thread.Sleep(msec);
                    // After the sleep, the short move's stop time is shifted back by msec, which
                    // ends it. Other active directions keep their own stop times.
                    tmMoveStop[dir] -= (TimeSpan.FromMilliseconds(msec));
                    // Rebuilds every flag from its stop time, so another direction still running
                    // from an earlier SetMove call keeps its 1.
                    for (int i = 0; i < 4; i++)
                    {
                        if (tmMoveStop[i] > DateTime.Now)
                        {
                            nMoveDir[i] = 1;
                        }
                        else
                        {
                            nMoveDir[i] = 0;
                        }
                    }
                    Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);
                }
            }
            finally
            {
                // Cleared even when an exception escapes, for example an IndexOutOfRangeException
                // from a dir outside 0 to 3; otherwise OnTimer would never end timed moves again.
                bSetMoveBusy = false;
            }
        }

        /// <summary>
        /// Writes each coordinate as its whole part, a "+", and the fractional part times 60 with
        /// three decimals. Example: dec -12.5 gives sign "-", whole part 12, and 0.5*60 = 30, so
        /// "&amp;dec=-12+30.000". Returns true once a reply contains the OK marker.
        /// </summary>
        public bool Align(double ra, double dec)
        {
            bool bRet = false;
            string cmd = strUrl + "align";
            string str;
            string sgn;
            double tmp;
            int ss;

            sgn = (ra >= 0) ? "" : "-";
            tmp = (sgn == "") ? ra : -ra;
            ss = (int)tmp;
            cmd += "?ra=" + ss.ToString("d", CultureInfo.InvariantCulture);
            tmp -= ss;
            tmp *= 60;
            str = tmp.ToString("f3", CultureInfo.InvariantCulture);
            if (str.Length == 1)
            {
                str = "0" + str;
            }
            cmd += "+" + str;

            sgn = (dec >= 0) ? "" : "-";
            tmp = (sgn == "") ? dec : -dec;
            ss = (int)tmp;
            cmd += "&dec=" + sgn + ss.ToString("d", CultureInfo.InvariantCulture);
            tmp -= ss;
            tmp *= 60;
            str = tmp.ToString("f3", CultureInfo.InvariantCulture);
            if (str.Length == 1)
            {
                str = "0" + str;
            }
            cmd += "+" + str;

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }
        /// <summary>
        /// Same encoding as Align, but the minutes have five decimals. Example: ra 10.123456 gives
        /// "?ra=10+" followed by 0.123456*60 = 7.40736, so "?ra=10+7.40736".
        /// </summary>
        public bool GotoRaDec(double ra, double dec)
        {
            bool bRet = false;
            string cmd = strUrl + "gotoradec";
            string str;
            string sgn;
            double tmp;
            int dd;

            sgn = (ra >= 0) ? "" : "-";
            tmp = (sgn == "") ? ra : -ra;
            dd = (int)tmp;
            cmd += "?ra=" + dd.ToString("d", CultureInfo.InvariantCulture);
            tmp -= dd;
            tmp *= 60;
            str = tmp.ToString("f5", CultureInfo.InvariantCulture);
            if (str.Length == 1)
            {
                str = "0" + str;
            }
            cmd += "+" + str;

            sgn = (dec >= 0) ? "" : "-";
            tmp = (sgn == "") ? dec : -dec;
            dd = (int)(tmp);
            cmd += "&dec=" + sgn + dd.ToString("d", CultureInfo.InvariantCulture);
            tmp -= dd;
            tmp *= 60;
            str = tmp.ToString("f5", CultureInfo.InvariantCulture);
            if (str.Length == 1)
            {
                str = "0" + str;
            }
            cmd += "+" + str;

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }


        /// <summary>
        /// Sends type J2000 when j2000 is true and NOW otherwise, retrying until a reply contains
        /// the OK marker.
        /// </summary>
        public bool SetRadecType(bool j2000)
        {
            bool bRet = false;
            string cmd = "setradectype?type=";
            if (j2000)
            {
                cmd += "J2000";
            }
            else
            {
                cmd += "NOW";
            }
            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(strUrl + cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }
        /// <summary>
        /// Makes a single attempt. If a reply contains both "NOW" and "J2000", J2000 wins because
        /// it is tested last. A reply with neither, including the "TimeOver" failure text, returns
        /// false with j2000 false.
        /// </summary>
        public bool GetRadecType(ref bool j2000)
        {
            bool bRet = false;
            j2000 = false;

            string cmd = "getradectype";

            string resp = SendHttpCmd(strUrl + cmd, false);
            if (resp.IndexOf("NOW") >= 0)
            {
                j2000 = false;
                bRet = true;
            }
            if (resp.IndexOf("J2000") >= 0)
            {
                j2000 = true;
                bRet = true;
            }
            return bRet;
        }

        /// <summary>
        /// Runs a full status fetch on every call and returns one field as a double. GOTO becomes 1
        /// or 0, STATE goes through ConvMode, and an unmatched enum value gives -1. If the fetch
        /// fails, the zeroed outputs give 0.
        /// </summary>
        public void GetStatus(TenStat state, out double data)
        {
            double ra, dec;
            bool bgoto;
            string mode;

            GetStatus(out ra, out dec, out bgoto, out mode);

            data = -1;
            switch (state)
            {
                case TenStat.RA:
                    data = ra;
                    break;
                case TenStat.DEC:
                    data = dec;
                    break;
                case TenStat.GOTO:
                    data = bgoto ? 1 : 0;
                    break;
                case TenStat.STATE:
                    data = ConvMode(mode);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Maps INIT to 0, USER to 1, CHART to 2 and SCOPE to 3. Any other text, including an empty
        /// mode after a failed fetch, also gives 0, the same as INIT.
        /// </summary>
        private int ConvMode(string mode)
        {
            int bRet = 0;
            if (mode == "INIT")
            {
                bRet = 0;
            }
            else if (mode == "USER")
            {
                bRet = 1;
            }
            else if (mode == "CHART")
            {
                bRet = 2;
            }
            else if (mode == "SCOPE")
            {
                bRet = 3;
            }
            return bRet;
        }

        /// <summary>
        /// Succeeds only when all four fields of one reply parse, and then stops retrying. A failed
        /// attempt can leave partly parsed values in the outputs even though false is returned.
        /// Example: a reply containing
        /// "&lt;!--RA=12.5&amp;DEC=-30.25&amp;GOTO=0&amp;STATE=SCOPE--&gt;" gives ra 12.5, dec
        /// -30.25, bgoto false and mode "SCOPE".
        /// </summary>
        public bool GetStatus(out double ra, out double dec, out bool bgoto, out string mode)
        {
            int nCnt = 0;
            ra = 0;
            dec = 0;
            bgoto = false;
            mode = "";
            for (int i = 0; i < RETRY; i++)
            {
                // The count is reset on each attempt, so fields from different replies are never
                // combined into a success.
                nCnt = 0;
                string resp = SendHttpCmd(strUrl + "getstatus2", true);
                int nPos = resp.IndexOf("<!--RA=");
                if (nPos >= 0)
                {
                    // Skips the "<!--" prefix so that msg starts at "RA="; the text up to the next
                    // "-->" holds the four &-separated fields.
                    string msg = resp.Substring(nPos + 4);
                    nPos = msg.IndexOf("-->");
                    if (nPos >= 0)
                    {
                        resp = msg.Substring(0, nPos);

                        string[] aryStr = resp.Split('&');
                        if (aryStr.Length == 4)
                        {
                            if (aryStr[0].IndexOf("RA=") == 0)
                            {
                                resp = aryStr[0].Substring(3);
                                if (double.TryParse(resp, NumberStyles.Float, CultureInfo.InvariantCulture, out ra))
                                {
                                    nCnt++;
                                }
                            }

                            if (aryStr[1].IndexOf("DEC=") == 0)
                            {
                                resp = aryStr[1].Substring(4);
                                if (double.TryParse(resp, NumberStyles.Float, CultureInfo.InvariantCulture, out dec))
                                {
                                    nCnt++;
                                }
                            }

                            if (aryStr[2].IndexOf("GOTO=") == 0)
                            {
                                resp = aryStr[2].Substring(5);
                                bgoto = resp == "1";
                                nCnt++;
                            }

                            if (aryStr[3].IndexOf("STATE=") == 0)
                            {
                                mode = aryStr[3].Substring(6);
                                nCnt++;

                                // The early exit sits inside the STATE branch, so it happens only
                                // after all four fields have counted.
                                if (nCnt == 4)
                                {
                                    break; // for
                                }
                            }
                        }
                    }
                }
            }
            return (nCnt == 4);
        }

        /// <summary>
        /// Takes exactly 25 characters from "RA+=", which is
        /// "RA+=x&amp;RA-=x&amp;DEC+=x&amp;DEC-=x" with one-character values. guide becomes true if
        /// any direction reads "1". Success requires the fourth key to match "DEC-". Makes a single
        /// attempt with no retry.
        /// </summary>
        public bool GetGuideStatus(ref bool guide)
        {
            string[] aryStr = { "RA+", "RA-", "DEC+", "DEC-" };
            bool bRet = false;
            guide = false;

            string resp = SendHttpCmd(strUrl + "getguidestatus", false);
            int nPos = resp.IndexOf("RA+=");
            if (nPos >= 0)
            {
                string msg = resp.Substring(nPos);
                if (msg.Length >= 25)
                {
                    resp = msg.Substring(0, 25);

                    string[] strings = resp.Split('&');
                    if (strings.Length == 4)
                    {
                        for (int i = 0; i < 4; i++)
                        {
                            String[] str2 = strings[i].Split('=');
                            if (str2.Length == 2)
                            {
                                if (str2[0].IndexOf(aryStr[i]) == 0)
                                {
                                    if (str2[1] == "1")
                                    {
                                        guide = true;
                                    }
                                    if (i == 3)
                                    {
                                        bRet = true;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return bRet;
        }

        /// <summary>
        /// Reads the 7 characters "TRACK=d", so only a one-digit value fits. A parse failure
        /// returns false and leaves track as the caller passed it.
        /// </summary>
        public bool GetTrackStatus(ref bool track)
        {
            bool bRet = false;

            string resp = SendHttpCmd(strUrl + "gettrackstatus", false);
            int nPos = resp.IndexOf("TRACK=");
            if (nPos >= 0)
            {
                string msg = resp.Substring(nPos);
                if (msg.Length >= 7)
                {
                    resp = msg.Substring(0, 7);

                    string[] strings = resp.Split('=');
                    if (strings.Length == 2)
                    {
                        if (strings[0].IndexOf("TRACK") == 0)
                        {
                            try
                            {
                                int ival = int.Parse(strings[1]);
                                track = ival == 1;
                                bRet = true;
                            }
                            catch
                            {

                            }
                        }
                    }
                }
            }
            return bRet;
        }


        public bool SetSpeed(int spd)
        {
            bool bRet = false;
            string cmd = strUrl + "setspeed";

            cmd += "?speed=" + spd.ToString();

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Multiplies each rate by 3600 and truncates toward zero. Example: 0.004178*3600 = 15.04,
        /// which is sent as 15. Any rate with magnitude below 1/3600 is sent as 0.
        /// </summary>
        public bool SetPulseSpeed(double dRightAscensionRate, double dDeclinationRate)
        {
            bool bRet = false;

            int nRate;

            nRate = (int)(dRightAscensionRate * 3600);
            int nSpeedRa = nRate;

            nRate = (int)(dDeclinationRate * 3600);
            int nSpeedDec = nRate;

            string cmd = strUrl + "setpulsespeed";
            cmd += "?ra=" + nSpeedRa.ToString("d", CultureInfo.InvariantCulture);
            cmd += "&dec=" + nSpeedDec.ToString("d", CultureInfo.InvariantCulture);

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Sends dir and ms to the controller unchanged and retries until a reply contains the OK
        /// marker.
        /// </summary>
        public bool MovePulse(int dir, int ms)
        {
            bool bRet = false;
            string cmd = strUrl + "movepulse";

            cmd += "?direct=" + dir.ToString();
            cmd += "&duration=" + ms.ToString();

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }
        /// <summary>
        /// SetMove and OnTimer pass 0/1 flags here. All zeros is what they send once every timed
        /// direction has expired.
        /// </summary>
        public bool Move(int north, int south, int east, int west)
        {
            bool bRet = false;
            string cmd = strUrl + "move";

            cmd += "?north=" + north.ToString();
            cmd += "&south=" + south.ToString();
            cmd += "&east=" + east.ToString();
            cmd += "&west=" + west.ToString();

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        public bool Stop()
        {
            bool bRet = false;
            string cmd = strUrl + "stop";

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Adds init=off when the InitOff registry value was "True". OnTimer calls this on
        /// connection.
        /// </summary>
        public bool Start()
        {
            bool bRet = false;
            string cmd;
            if (bInitOff)
            {
                cmd = strUrl + "start?init=off";
            }
            else
            {
                cmd = strUrl + "start";
            }

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        public bool Home()
        {
            bool bRet = false;
            string cmd = strUrl + "home";

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Turns the signs into E/W and N/S letters and splits each magnitude into whole degrees
        /// and minutes, with the minutes rounded to an integer by "f0". Example: longitude -139.75,
        /// latitude 35.5 and timezone 9 give
        /// "?longitude=W139+45&amp;latitude=N35+30&amp;timezone=9".
        /// </summary>
        public bool SetPlace(double longitude, double latitude, int timezone)
        {
            bool bRet = false;

            string lon_sgn = (longitude >= 0) ? "E" : "W";
            string lat_sgn = (latitude >= 0) ? "N" : "S";
            if (longitude < 0)
            {
                longitude = -longitude;
            }
            if (latitude < 0)
            {
                latitude = -latitude;
            }
            string cmd = strUrl + "setplace";
            int dd = (int)longitude;
            cmd += "?longitude=" + lon_sgn + dd.ToString("d", CultureInfo.InvariantCulture);
            longitude -= dd;
            longitude *= 60;
            cmd += "+" + longitude.ToString("f0", CultureInfo.InvariantCulture);

            dd = (int)(latitude);
            cmd += "&latitude=" + lat_sgn + dd.ToString("d", CultureInfo.InvariantCulture);
            latitude -= dd;
            latitude *= 60;
            cmd += "+" + latitude.ToString("f0", CultureInfo.InvariantCulture);
            cmd += "&timezone=" + timezone.ToString("d", CultureInfo.InvariantCulture);

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Reverses SetPlace. Success needs all three fields from one reply, and the loop stops
        /// retrying as soon as they parse.
        /// </summary>
        public bool GetPlace(out double longitude, out double latitude, out int timezone)
        {
            int nCnt = 0;
            longitude = 0;
            latitude = 0;
            timezone = 0;
            for (int i = 0; i < RETRY; i++)
            {
                nCnt = 0;
                string resp = SendHttpCmd(strUrl + "getplace", false);
                int nPos = resp.IndexOf("longitude=");
                if (nPos >= 0)
                {
                    string msg = resp.Substring(nPos);
                    nPos = msg.IndexOf("timezone=");
                    if (nPos >= 0)
                    {
                        // Keeps "timezone=" and exactly two more characters, so the timezone value
                        // is read from those two characters alone.
                        resp = msg.Substring(0, nPos + 11);

                        string[] aryStr = resp.Split('&');
                        if (aryStr.Length == 3)
                        {
                            if (aryStr[0].IndexOf("longitude=") == 0)
                            {
                                // Index 10 is the E/W letter right after "longitude=". The rest
                                // splits on "+" into whole degrees and minutes. Example:
                                // "longitude=W139+45" gives 139 + 45/60 = 139.75, negated to
                                // -139.75.
                                int sgn = aryStr[0][10];
                                resp = aryStr[0].Substring(11);
                                string[] tmpa = resp.Split('+');
                                double frac;
                                if (tmpa.Length == 2)
                                {
                                    if (double.TryParse(tmpa[0], NumberStyles.Float, CultureInfo.InvariantCulture, out longitude))
                                    {
                                        if (double.TryParse(tmpa[1], NumberStyles.Float, CultureInfo.InvariantCulture, out frac))
                                        {
                                            longitude = longitude + frac / 60;
                                            if (sgn == 'W')
                                            {
                                                longitude = -longitude;
                                            }
                                            nCnt++;
                                        }
                                    }
                                }
                            }
                            if (aryStr[1].IndexOf("latitude=") == 0)
                            {
                                // Index 9 is the N/S letter after "latitude=", and S negates the
                                // result in the same way as W does above.
                                int sgn = aryStr[1][9];
                                resp = aryStr[1].Substring(10);
                                string[] tmpa = resp.Split('+');
                                double frac;
                                if (tmpa.Length == 2)
                                {
                                    if (double.TryParse(tmpa[0], NumberStyles.Float, CultureInfo.InvariantCulture, out latitude))
                                    {
                                        if (double.TryParse(tmpa[1], NumberStyles.Float, CultureInfo.InvariantCulture, out frac))
                                        {
                                            latitude = latitude + frac / 60;
                                            if (sgn == 'S')
                                            {
                                                latitude = -latitude;
                                            }
                                            nCnt++;
                                        }
                                    }
                                }
                            }

                            if (aryStr[2].IndexOf("timezone=") == 0)
                            {
                                resp = aryStr[2].Substring(9);
                                if (int.TryParse(resp, out timezone))
                                {
                                    nCnt++;

                                    if (nCnt == 3)
                                    {
                                        break;      // for
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return (nCnt == 3);
        }

        /// <summary>
        /// Joins year, month, day, hour, minute and second with "+", each padded to at least two
        /// digits; a month of 3 becomes "03" and the year keeps all its digits. tm is sent as
        /// given, with no time-zone conversion.
        /// </summary>
        public bool SetTime(DateTime tm)
        {
            bool bRet = false;
            int[] ary = new int[6];
            ary[0] = tm.Year;
            ary[1] = tm.Month;
            ary[2] = tm.Day;
            ary[3] = tm.Hour;
            ary[4] = tm.Minute;
            ary[5] = tm.Second;

            string cmd = strUrl + "settime";
            cmd += "?TIME=";
            for (int i = 0; i < 6; i++)
            {
                if (i > 0)
                {
                    cmd += "+";
                }
                cmd += ary[i].ToString("d2");
            }

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Takes 24 characters from "TIME=", which is the 5-character key plus
        /// "YYYY+MM+DD+hh+mm+ss" (19 characters). tm keeps DateTime.Now unless one reply yields all
        /// six integers.
        /// </summary>
        public bool GetTime(ref DateTime tm)
        {
            int nCnt = 0;
            tm = DateTime.Now;
            for (int i = 0; i < RETRY; i++)
            {
                nCnt = 0;
                string resp = SendHttpCmd(strUrl + "gettime", false);
                int nPos = resp.IndexOf("TIME=");
                if (nPos >= 0)
                {
                    string msg = resp.Substring(nPos);
                    if (msg.Length >= 24)
                    {
                        resp = msg.Substring(0, 24);

                        String[] strings = resp.Split('=');
                        if (strings.Length == 2)
                        {
                            if (strings[0].IndexOf("TIME") == 0)
                            {
                                String[] str2 = strings[1].Split('+');
                                if (str2.Length == 6)
                                {
                                    int[] ary = new int[6];
                                    for (int j = 0; j < 6; j++)
                                    {
                                        if (int.TryParse(str2[j], out ary[j]))
                                        {
                                            ++nCnt;
                                        }
                                    }
                                    if (nCnt == 6)
                                    {
                                        tm = new DateTime(ary[0], ary[1], ary[2], ary[3], ary[4], ary[5]);
                                        break; // for
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return (nCnt == 6);
        }

        /// <summary>
        /// Takes 12 characters from "VERSION=", so the value has 4 characters. It is scaled by 100
        /// and truncated: "VERSION=2.50" gives 250. Any parse failure leaves 0 and returns false.
        /// </summary>
        public bool GetFirmewareVersion(ref int ver)
        {
            bool bRet = false;
            ver = 0;
            string resp = SendHttpCmd(strUrl + "version", false);
            int nPos = resp.IndexOf("VERSION=");
            if (nPos >= 0)
            {
                string msg = resp.Substring(nPos);
                if (msg.Length >= 12)
                {
                    resp = msg.Substring(0, 12);

                    string[] strings = resp.Split('=');
                    if (strings.Length == 2)
                    {
                        if (strings[0].IndexOf("VERSION") == 0)
                        {
                            try
                            {
                                ver = (int)(double.Parse(strings[1], CultureInfo.InvariantCulture) * 100);
                                bRet = true;
                            }
                            catch
                            {
                                ver = 0;
                            }
                        }
                    }
                }
            }
            return bRet;
        }

        /// <summary>
        /// code is -1 unless parsing succeeds. The result is always copied to nMountCode and
        /// logged, whether or not parsing succeeded. A two-digit value takes the 12-character
        /// branch.
        /// </summary>
        public bool GetMountCode(ref int code)
        {
            bool bRet = false;
            code = -1;
            string resp = SendHttpCmd(strUrl + "getmountcode", false);
            int nPos = resp.IndexOf("MOUNTCODE=");
            if (nPos >= 0)
            {
                string msg = resp.Substring(nPos);
                if (msg.Length >= 11)
                {
                    // msg[10] is the first character after "MOUNTCODE=". A single-digit value
                    // ends at msg[10], followed by the "-->" of the comment or by nothing, and
                    // keeps 11 characters.
                    if (msg.Length == 11 || msg[11] == '-')
                    {
                        resp = msg.Substring(0, 11);
                    }
                    else
                    {
                        resp = msg.Substring(0, 12);
                    }
                    string[] strings = resp.Split('=');
                    if (strings.Length == 2)
                    {
                        if (strings[0].IndexOf("MOUNTCODE") == 0)
                        {
                            try
                            {
                                code = int.Parse(strings[1]);
                                bRet = true;
                            }
                            catch
                            {
                                code = -1;
                            }
                        }
                    }
                }
            }
            nMountCode = code;
            SysLog.WriteLog(0, "GetMountCode", "nMountCode:" + nMountCode.ToString());
            return bRet;
        }

        /// <summary>
        /// Sends ra and dec with the invariant "f" format, which has two decimals, so 12.3456
        /// becomes "12.35". The reply is the 10 characters "PIERSIDE=d". A value of 1 maps to
        /// pierEast and any other number to pierWest. A missing marker or an unparsable value moves
        /// on to the next attempt, so pierUnknown comes back only after all attempts fail.
        /// </summary>
        public ASCOM.DeviceInterface.PierSide CalcSideOfPier(double ra, double dec)
        {
            ASCOM.DeviceInterface.PierSide pierSide = ASCOM.DeviceInterface.PierSide.pierUnknown;
            string cmd = strUrl + "calc_sideofpier";
            cmd += "?ra=" + ra.ToString("f", CultureInfo.InvariantCulture);
            cmd += "&dec=" + dec.ToString("f", CultureInfo.InvariantCulture);

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                int nPos = resp.IndexOf("PIERSIDE=");
                if (nPos >= 0)
                {
                    string msg = resp.Substring(nPos);
                    SysLog.WriteLog(0, "CalcSideOfPier", "Recive:" + msg);
                    if (msg.Length >= 10)
                    {
                        resp = msg.Substring(0, 10);
                        string[] strings = resp.Split('=');
                        if (strings.Length == 2)
                        {
                            if (strings[0].IndexOf("PIERSIDE") == 0)
                            {
                                try
                                {
                                    pierSide = short.Parse(strings[1]) == 1 ? ASCOM.DeviceInterface.PierSide.pierEast : ASCOM.DeviceInterface.PierSide.pierWest;
                                }
                                catch
                                {
                                    pierSide = ASCOM.DeviceInterface.PierSide.pierUnknown;
                                    continue;
                                }
                                break;
                            }
                        }
                    }
                }
            }
            return pierSide;
        }

        /// <summary>
        /// Reads the current side with the same reply format and retry rules as CalcSideOfPier.
        /// </summary>
        public ASCOM.DeviceInterface.PierSide GetPierSide()
        {
            ASCOM.DeviceInterface.PierSide pierSide = ASCOM.DeviceInterface.PierSide.pierUnknown;
            string cmd = strUrl + "get_pierside";

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                int nPos = resp.IndexOf("PIERSIDE=");
                if (nPos >= 0)
                {
                    string msg = resp.Substring(nPos);
                    SysLog.WriteLog(0, "GetPierSide", "Recive:" + msg);
                    if (msg.Length >= 10)
                    {
                        resp = msg.Substring(0, 10);
                        string[] strings = resp.Split('=');
                        if (strings.Length == 2)
                        {
                            if (strings[0].IndexOf("PIERSIDE") == 0)
                            {
                                try
                                {
                                    pierSide = short.Parse(strings[1]) == 1 ? ASCOM.DeviceInterface.PierSide.pierEast : ASCOM.DeviceInterface.PierSide.pierWest;
                                }
                                catch
                                {
                                    pierSide = ASCOM.DeviceInterface.PierSide.pierUnknown;
                                    continue;
                                }
                                break;
                            }
                        }
                    }
                }
            }
            return pierSide;
        }
        /// <summary>
        /// Only pierEast sends 1. pierWest and pierUnknown both send 0.
        /// </summary>
        public bool SetPierSide(ASCOM.DeviceInterface.PierSide pier)
        {
            bool bRet = false;
            string cmd;
            string pos = (pier == ASCOM.DeviceInterface.PierSide.pierEast) ? "1" : "0";
            cmd = strUrl + "set_pierside" + "?pierside=" + pos;

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    SysLog.WriteLog(0, "SetPierSide", "Recive:OK");
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }
        /// <summary>
        /// axisPrimary sends axis 0 and every other axis sends 1. The rate is narrowed to float and
        /// written with six decimals, so 0.5 becomes "0.500000".
        /// </summary>
        public bool MoveAxis(ASCOM.DeviceInterface.TelescopeAxes axis, double rate)
        {
            bool bRet = false;
            string cmd;
            string ak = (axis == ASCOM.DeviceInterface.TelescopeAxes.axisPrimary) ? "0" : "1";
            float ark = (float)rate;

            cmd = strUrl + "move_axis" + "?axis=" + ak + "&rate=" + ark.ToString("f6", CultureInfo.InvariantCulture);
            SysLog.WriteLog(0, "MoveAxis", cmd);

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    SysLog.WriteLog(0, "MoveAxis", "Recive:OK");
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        public bool SetPark()
        {
            bool bRet = false;
            string cmd = strUrl + "set_park";

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    SysLog.WriteLog(0, "SetPark", "Recive:OK");
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }
        /// <summary>
        /// bPark changes only on an OK reply, so a failed attempt leaves the park state as it was.
        /// </summary>
        public bool Park()
        {
            bool bRet = false;
            string cmd = strUrl + "goto_park";

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bPark = true;
                    SysLog.WriteLog(0, "Park", "Recive:OK");
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }
        public bool UnPark()
        {
            bool bRet = false;
            string cmd = strUrl + "unpark";

            for (int i = 0; i < RETRY; i++)
            {
                string resp = SendHttpCmd(cmd, false);
                if (resp.IndexOf("<!--OK-->") >= 0)
                {
                    bPark = false;
                    SysLog.WriteLog(0, "UnPark", "Recive:OK");
                    bRet = true;
                    break;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Reads the text from "altitude=" up to "&lt;!--OK--&gt;" and splits it on "&amp;".
        /// Example: "altitude=45.5&amp;azimuth=180.25&lt;!--OK--&gt;" gives alt 45.5 and az 180.25.
        /// Retries until both values parse.
        /// </summary>
        public bool GetAltAz(out double alt, out double az)
        {
            int nCnt = 0;
            alt = 0;
            az = 0;
            for (int i = 0; i < RETRY; i++)
            {
                nCnt = 0;
                string resp = SendHttpCmd(strUrl + "getaltaz", false);
                SysLog.WriteLog(0,"GetAltAz str:", resp);
                int nPos = resp.IndexOf("altitude=");
                if (nPos >= 0)
                {
                    string msg = resp.Substring(nPos);
                    nPos = msg.IndexOf("<!--OK-->");
                    if (nPos >= 0)
                    {
                        resp = msg.Substring(0, nPos);
                        SysLog.WriteLog(0, "GetAltAz", resp);
                        string[] aryStr = resp.Split('&');
                        if (aryStr.Length == 2)
                        {
                            if (aryStr[0].IndexOf("altitude=") == 0)
                            {
                                resp = aryStr[0].Substring(9);
                                if (double.TryParse(resp, NumberStyles.Float, CultureInfo.InvariantCulture, out alt))
                                {
                                    nCnt++;
                                }
                            }

                            if (aryStr[1].IndexOf("azimuth=") == 0)
                            {
                                resp = aryStr[1].Substring(8);
                                if (double.TryParse(resp, NumberStyles.Float, CultureInfo.InvariantCulture, out az))
                                {
                                    nCnt++;
                                }
                            }
                        }
                    }
                }
                if (nCnt == 2)
                {
                    break; // for
                }
            }
            SysLog.WriteLog(0, "GetAltAz", "Alt:" + alt.ToString() + " Az:" + az.ToString());
            return (nCnt == 2);
        }


        /// <summary>
        /// Opens the key read-only. If the key is missing, the fields keep their current values.
        /// The two flags are compared with the text "True" because SaveRegistry writes bool values,
        /// which RegistryKey.SetValue stores as strings.
        /// </summary>
        public void LoadRegistry()
        {
            RegistryKey k;
            using (k = Registry.CurrentUser.OpenSubKey(@"Software\ASCOM\Driver\Telescope\StarBookTEN", false))
            {
                if (k != null)
                {
                    strUrl = (string)k.GetValue("Url", "http://169.254.0.2/");
                    // SaveLog is written as a DWord, so it reads back as an int. A value stored as
                    // a string under this name would make this cast throw.
                    int val = (int)k.GetValue("SaveLog", 0);
                    string chk = (string)k.GetValue("CheckFirmeware", "False");
                    bChkFirme = (chk == "True") ? true : false;
                    bSaveLog = (val == 1);      // レジストリから読み込む
                    string infil = (string)k.GetValue("InitOff", "False");
                    bInitOff = (infil == "True") ? true : false;
                    k.Close();
                }
            }
        }
        /// <summary>
        /// CreateSubKey opens the key if it exists and creates it otherwise. The flags are written
        /// as "True"/"False" strings, which LoadRegistry expects.
        /// </summary>
        public void SaveRegistry()
        {
            RegistryKey k;
            using (k = Registry.CurrentUser.CreateSubKey(@"Software\ASCOM\Driver\Telescope\StarBookTEN"))
            {
                k.SetValue("Url", strUrl);
                if (bSaveLog)
                {
                    k.SetValue("SaveLog", 1, RegistryValueKind.DWord);      // レジストリに保存
                }
                else
                {
                    k.SetValue("SaveLog", 0, RegistryValueKind.DWord);      // レジストリに保存
                }
                k.SetValue("CheckFirmeware", bChkFirme);      // レジストリに保存
                k.SetValue("InitOff", bInitOff);      // レジストリに保存

                k.Close();
            }
        }

        /// <summary>
        /// Every request goes through here under syncLock with a 3 s timeout, and the reply is
        /// decoded as Shift_JIS. Any exception, such as a timeout, a refused connection or a
        /// malformed URL when strUrl is empty, returns "TimeOver". That text contains none of the
        /// markers callers search for, so they treat it as a failed attempt and retry.
        /// </summary>
        public string SendHttpCmd(string cmd, bool bAuto)
        {
            string resp = "";
            lock (syncLock)
            {
                SysLog.WriteLog(0, "SendHttpCmd", cmd);
                try
                {
                    Encoding enc;
                    resp = "";
                    enc = Encoding.GetEncoding("Shift_JIS");

                    WebRequest wRequest = WebRequest.Create(cmd);
                    // #5 プロキシサーバを使わなくする
                    wRequest.Proxy = null;
                    // #6 タイムアウト秒をセットする
                    wRequest.Timeout = 3000;

                    // #7 Webサーバからの応答を得る
                    WebResponse wResponse = wRequest.GetResponse();

                    // #8 Webサーバからのレスポンスのストリームを取得する
                    Stream resStream = wResponse.GetResponseStream();

                    // #9 Webサーバから受け取ったストリームをStreamReader型に格納する
                    StreamReader sr = new StreamReader(resStream, enc);

                    // #10 Webサーバから受け取ったHTMLを変数htmlに格納する
                    resp = sr.ReadToEnd();
                    // Logs the whole reply before any parsing, which is useful when a fixed-length
                    // slice in a caller does not match.
                    SysLog.WriteLog(0, "RecvHttpCmd", resp);

                    // #11 クローズ処理
                    sr.Close();
                    resStream.Close();
                    wResponse.Close();
                }
                catch
                {
                    resp = "TimeOver";
                }
            }
            return (resp);
        }
    }
}
