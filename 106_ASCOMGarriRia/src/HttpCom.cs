/*
 * Drives a StarBook TEN mount controller over HTTP: each public command builds a URL from strUrl,
 * sends it through SendHttpCmd, and looks for "<!--OK-->" or a key=value fragment in the reply,
 * usually retrying up to RETRY times. SendHttpCmd guards each request with the bBusy flag and
 * turns any exception into the text "TimeOver", which no caller treats as success. A 100 ms
 * thread-pool timer, started in the constructor after the registry is loaded, ends timed SetMove
 * drives and calls Start and GetMountCode when bConnect turns on. SetMove and the timer share
 * nMoveDir and tmMoveStop and serialise on lockObj.
 */
using System;
using System.Windows.Forms;
using System.Net;
using System.IO;
using System.Text;
using System.Globalization;
using System.Threading;
using Microsoft.Win32;

namespace ASCOM.GarriRia
{
/// <summary>
/// StarBook TENのインターフェイスクラス
/// </summary>
public class HttpCom
{
	/// <summary>
	/// Each command makes at most this many attempts and stops early at the first accepted reply.
	/// </summary>
	private const int		RETRY		= 3;			///< リトライ回数
	/// <summary>
	/// Seconds SendHttpCmd waits for another request to clear bBusy before giving up on its own
	/// send.
	/// </summary>
	private const double	TIMEOVER	= 5;			///< タイムオーバー
	/// <summary>
	/// Kept in a field so the running timer stays referenced for the life of this object.
	/// </summary>
	private System.Threading.Timer timer;				///< 内部使用タイマ
	public string	strUrl;								///< StarBook TEN のURL
	public bool		bSaveLog;							///< ログ記録のオン/オフを指定
	public bool		bInitOff;							///< [start]コマンドに init=off を含める
	public string	strVersion;							///< ファームウェアバージョン
	/// <summary>
	/// Written by the driver side and read on the timer thread; the timer copies it into bConnected
	/// and compares it with bConnectOld to find the off-to-on edge.
	/// </summary>
	public volatile bool bConnect;						///< StarBook TENへの接続（tureで接続、falseで切断）
	public volatile bool bConnected;					///< StarBook TENへの接続状態
	private volatile bool  bConnectOld;					///< bConnectの旧値
	public bool		bChkFirme;							///< ファームウェアを確認したかどうか
	public volatile bool bPark;							///< 駐機中かどうか
	/// <summary>
	/// Starts at -1000 so it differs from the -1 that GetMountCode stores when a reply cannot be
	/// parsed; it changes only inside GetMountCode.
	/// </summary>
	public  int		nMountCode			 = -1000;		///< マウントコード　異常検出用に初期化

	/// <summary>
	/// True only while SendHttpCmd is inside its request; other calls wait on it or, for status
	/// polls, return empty at once.
	/// </summary>
	private bool	bBusy;								///< 通信の重複実行を防止する
	public  bool    bPulseGuiding        = false;		///< SetPulse実行中はtrue

	/// <summary>
	/// Indexed by direction 0 to 3, the same index SetMove takes; an entry matters only while the
	/// matching nMoveDir entry is 1.
	/// </summary>
	private DateTime[] tmMoveStop;						///< 駆動停止条件：駆動停止の予定時刻（各方向の駆動ごと）
	/// <summary>
	/// Holds 1 while a direction is driving and 0 otherwise; all four entries go to Move in order
	/// as its north, south, east and west arguments.
	/// </summary>
	private byte[]	nMoveDir;							///< 駆動方向（各方向ごと）
	/// <summary>
	/// Set for the span of SetMove so the timer leaves the drive flags alone while SetMove is
	/// changing them.
	/// </summary>
	private bool	bSetMoveBusy;						///< SetMove実行中かどうか
	/// <summary>
	/// Taken by both OnTimer and SetMove, so a timer tick never sees the drive arrays half updated.
	/// </summary>
	private object lockObj = new object();				///< スレッドロック用

	/// <summary>
	/// StarBook TENの現在情報取得要求コマンド
	/// </summary>
	public enum TenStat
	{
		RA = 0,		///< 赤経情報取得
		DEC,		///< 赤緯情報取得
		GOTO,		///< GOTO中か[1/0]
		STATE		///< StarBook TENのモード[INIT/USER/CHART/SCOPE]
	}

	/// <summary>
	/// initializer
	/// </summary>
	///
	public HttpCom()
	{
		strVersion	= "";
		bConnect	= false;			// StarBook TENへの接続
		bConnected	= false;			// StarBook TENへの接続状態
		bConnectOld = bConnect;			// bConnectの旧値
		strUrl = "";					// StarBook TENのURL
		bChkFirme = false;				// ファームウェアを確認したかどうか
		bBusy = false;					// 通信中かどうか

		// Four slots, one per drive direction; starting every stop time at now with the flag at 0
		// leaves nothing to stop on the first tick.
		tmMoveStop  = new DateTime[4];	// 駆動停止の予定時刻（各方向の駆動ごと）
		nMoveDir    = new byte[4];		// 駆動方向（各方向ごと）
		for (int i=0; i<4; i++) {
			tmMoveStop[i] = DateTime.Now;
			nMoveDir[i] = 0;
		}

		// Loaded before the timer starts so the first tick already sees the stored URL; if the
		// registry key is missing, strUrl stays empty and every tick does nothing.
		LoadRegistry();

		// 通信定期処理
		TimerCallback timerDelegate = new TimerCallback(OnTimer);
		// Due time 0 makes the first tick fire at once, and later ticks follow every 100 ms on a
		// thread-pool thread.
		timer  = new System.Threading.Timer( timerDelegate, 
							null, 
							0, 
							100);
	}

	/// <summary>
	/// timer callback
	/// </summary>
	/// <param name="o"></param>
	private void OnTimer(System.Object o)
	{
		bool		bChg;
		int			i;

		// Everything below runs under lockObj, so a SetMove call blocks the whole tick, including
		// the connect handling, until it returns.
		lock (lockObj)		// 書き込んでる間に読み取りに来ない
		{
			// With no URL configured no command can be built, so timed drives and connect changes
			// wait until strUrl is set.
			if (strUrl != "") {
				// While SetMove is running it owns the drive flags and sends Move itself, so the
				// expiry check is skipped for this tick.
				if (!bSetMoveBusy) {
					// SetMoveで指定された駆動を終了させる
					bChg = false;
					// A direction is cleared once its stop time has passed; for example, a drive
					// set to stop 300 ms from now is cleared by the first tick at or after that
					// moment, up to about 100 ms later.
					for (i=0; i<4; i++) {
						if (nMoveDir[i] > 0) {
							if (tmMoveStop[i] <= DateTime.Now) {
								nMoveDir[i] = 0;
								bChg = true;
							}
						}
					}
					// Move is sent only when at least one flag changed, so a tick with no expired
					// drive adds no traffic.
					if (bChg) {
						// The remaining flags are sent, so directions that are still running keep
						// moving while the expired ones stop.
						Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);
						// bPulseGuiding drops only when all four directions have stopped.
						if (nMoveDir[0] == 0 && nMoveDir[1] == 0 && nMoveDir[2] == 0 && nMoveDir[3] == 0) {
							bPulseGuiding = false;		// 駆動中フラグオフ
						}
					}
				}

				// ASCOM接続状態からStarBook TEN接続状態を決定
				if (bConnect) {
					// True only on the tick where bConnect has just turned on; while it stays on,
					// Start and GetMountCode are not sent again.
					if (!bConnectOld & bConnect) {
						Start();						// 再接続であれば起動

						int	code = 0;
						// Sent for its side effect: GetMountCode stores the mount code in
						// nMountCode and logs it; the local value is not used.
						GetMountCode(ref code);
					}
					bConnected = true;					// StarBook TENへの接続状態
				} else {
					bConnected = false;					// StarBook TENへの接続状態
				}
				// Saved every tick so the next tick can tell whether bConnect has just turned on.
				bConnectOld = bConnect;					// bConnectの旧値
			}
		}
	}

	/// <summary>
	/// 任意の方向に駆動させる
	/// </summary>
	/// <param name="dir">駆動方向(0:+RA, 1:-RA, 2:+Dec, 3:-Dec)</param>
	/// <param name="msec">駆動時間</param>
	public void	SetMove(int dir, int msec)
	{
		// Holding lockObj keeps OnTimer out for the whole call, including the sleep of short
		// drives.
		lock (lockObj) {
		bSetMoveBusy = true;							// 連続でモータ駆動命令が来ている
		try {
			// dir must be 0 to 3; any other value throws from the array index before any command
			// is sent.
			tmMoveStop[dir] = DateTime.Now + TimeSpan.FromMilliseconds(msec);	// 駆動停止の予定時刻（各方向の駆動ごと）
			nMoveDir[dir]   = 1;						// 駆動中
			bPulseGuiding   = true;						// 駆動中フラグオン

			// Sends every direction's current flag, so drives started earlier on other directions
			// are repeated, not cancelled.
			Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);

			// 200ms以内の駆動を完了する
			if (msec <= 200) {
				// Short drives are timed here instead of by the timer, whose 100 ms period is too
				// coarse for them; the lock is held during this wait.
				Thread.Sleep(msec);						// 駆動時間待機
				for (int i=0; i<4; i++) {
					// Every stop time is moved earlier by the time slept, so the direction just
					// started stops now. For example, with dir 0 and msec 150, its stop time drops
					// back to about the moment it was set, which is in the past, so its flag
					// becomes 0.
					tmMoveStop[i] -= TimeSpan.FromMilliseconds(msec);
					// Another direction whose stop time is still ahead after the shift stays at 1
					// and is left for the timer to end.
					nMoveDir[i] = tmMoveStop[i] > DateTime.Now ? (byte)1 : (byte)0;
				}
				// Sends the updated flags right away, so the short drive ends without waiting for
				// a timer tick.
				Move(nMoveDir[0], nMoveDir[1], nMoveDir[2], nMoveDir[3]);
			}
			bSetMoveBusy = false;
		}
		finally {
			// Runs even if Move throws, so the timer is never locked out of its expiry check for
			// good.
			bSetMoveBusy = false;
		}
		}
	}

	/// <summary>
	/// StarBook TENに合わせこみコマンドを発行する
	/// </summary>
	/// <param name="ra">赤経(LongHour)</param>
	/// <param name="dec">赤緯(LongDegree)</param>
	/// <returns>成否 true:OK</returns>
	public bool Align(double ra, double dec)
	{
		bool	ret = false;
		string	cmd = strUrl + "align";
		string	sign;
		double	val;
		int		v;

		// 赤経値をコマンド形式（E+HHHH+MM.ms、E-HHHH-MM.ms）に変換する
		sign = (ra>=0) ? "" : "-";
		val  = (sign=="") ?  ra : -ra;
		v = (int)val;
		cmd = cmd + "?ra=" + v.ToString();
		// The fraction is turned into minutes; for example, ra 5.5 becomes "ra=5+30.000" and dec
		// -12.25 becomes "dec=-12+15.000".
		val -= v;
		val *= 60;
		// Invariant culture makes the decimal separator a dot whatever the PC locale.
		string str = val.ToString("f3", CultureInfo.InvariantCulture);
		if (str.Length == 1) {
			str = "0" + str;
		}
		cmd = cmd + "+" + str;
		sign = (dec>=0) ? "" : "-";
		val  = (sign=="") ? dec : -dec;
		v = (int)val;
		cmd = cmd + "&dec=" + sign + v.ToString();
		val -= v;
		val *= 60;
		str = val.ToString("f3", CultureInfo.InvariantCulture);
		if (str.Length == 1) {
			str = "0" + str;
		}
		cmd = cmd + "+" + str;

		// Only a reply containing "<!--OK-->" counts; an empty reply or "TimeOver" from
		// SendHttpCmd leads to another try.
		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに赤道座標で逆引要求コマンド発行する
	/// </summary>
	/// <param name="ra">赤経(LongHour)</param>
	/// <param name="dec">赤緯(LongDegree)</param>
	/// <returns>成否 true:OK</returns>
	public bool GotoRaDec(double ra, double dec)
	{
		bool	ret = false;
		string	cmd = strUrl + "gotoradec";
		string	sign;
		double	val;
		int		v;

		// 赤経値をコマンド形式（E+HHHH+MM.ms、E-HHHH-MM.ms）に変換する
		sign = (ra>=0) ? "" : "-";
		val  = (sign=="") ?  ra : -ra;
		v = (int)val;
		cmd = cmd + "?ra=" + v.ToString();
		val -= v;
		val *= 60;
		string str = val.ToString("f5", CultureInfo.InvariantCulture);
		if (str.Length == 1) {
			str = "0" + str;
		}
		cmd = cmd + "+" + str;
		sign = (dec>=0) ? "" : "-";
		val  = (sign=="") ? dec : -dec;
		v = (int)val;
		cmd = cmd + "&dec=" + sign + v.ToString();
		val -= v;
		val *= 60;
		str = val.ToString("f5", CultureInfo.InvariantCulture);
		if (str.Length == 1) {
			str = "0" + str;
		}
		cmd = cmd + "+" + str;

		// Retried like Align; true means the controller accepted the command, not that the move
		// has finished.
		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに赤道座標系変更コマンド発行する
	/// </summary>
	/// <param name="j2000">J2000:true</param>
	/// <returns>成否 true:OK</returns>
	public bool SetRadecType(bool j2000)
	{
		bool	ret = false;
		string	cmd = "setradectype?type=";
		// true sends "J2000" and false sends "NOW".
		cmd += j2000 ? "J2000" : "NOW";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(strUrl + cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに現在の赤道座標系取得コマンド発行する
	/// </summary>
	/// <param name="j2000">true:現在赤道座標系はJ2000 false:現在赤道座標系はJNOW</param>
	/// <returns>成否 true:OK</returns>
	public bool GetRadecType(ref bool j2000)
	{
		bool	ret = false;
		j2000 = false;

		// Sent once with no retry; an empty or failed reply contains neither token, so the method
		// returns false with j2000 left false.
		string reply = SendHttpCmd(strUrl + "getradectype", false);
		int i = reply.IndexOf("NOW");
		if (i >= 0) {
			j2000 = false;
			ret = true;
		}
		// Checked after "NOW", so a reply containing both tokens ends with j2000 true.
		i = reply.IndexOf("J2000");
		if (i >= 0) {
			j2000 = true;
			ret = true;
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに現在の情報取得コマンド発行する
	/// </summary>
	/// <param name="state">情報要求コマンド</param>
	/// <param name="data">情報要求に対応した現在情報
	///					RA   : 赤経(LongHour)
	///					DEC  : 赤緯(LongDegree)
	///					GOTO : 1=GOTO中、0=GOTO中でない
	///					STATE: 0:INIT、1:USER、2:CHART、3:SCOPE
	///					</param>
	public void GetStatus(TenStat state, out double data)
	{
		double	ra, dec;
		bool	bgoto;
		string	mode;

		// The success flag of the full overload is ignored; on a failed poll the zeroed outputs
		// from it are passed on, so RA, DEC and GOTO read 0 and STATE reads INIT.
		GetStatus(out ra, out dec, out bgoto, out mode);
		// -1 is left only when state matches none of the four cases.
		data = -1;
		switch (state) {
		case TenStat.RA:
			data = ra;				// StarBook TENの見ている赤経
			break;
		case TenStat.DEC:
			data = dec;				// StarBook TENの見ている赤緯
			break;
		case TenStat.GOTO:			// GOTO中か
			data = bgoto ? 1 : 0;	// 1:GOTO中
			break;
		case TenStat.STATE:			// StarBook TENのモード
			data = ConvMode(mode);	// 0:INIT、1:USER、2:CHART、3:SCOPE
			break;
		}
	}

	/// <summary>
	/// StarBook TENのmode文字列をint型に変換
	/// </summary>
	/// <param name="mode">StarBook TENの状態</param>
	/// <returns>0:INIT、1:USER、2:CHART、3:SCOPE</returns>
	private int ConvMode(string mode)
	{
		// Any text other than the four known modes, including an empty string, maps to 0, the same
		// value as INIT.
		int		ret = 0;		// 0:INIT
	
		if (mode == "INIT") {
			ret = 0;				// 0:INIT
		} else if	(mode == "USER") {
			ret = 1;				// 1:USER
		} else if	(mode == "CHART") {
			ret = 2;				// 2:CHART
		} else if	(mode == "SCOPE") {
			ret = 3;				// 3:SCOPE
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに現在の情報取得コマンド発行する
	/// </summary>
	/// <param name="ra">赤経(LongHour)</param>
	/// <param name="dec">赤緯(LongDegree)</param>
	/// <param name="bgoto">true:GOTO中</param>
	/// <param name="mode">INIT、USER、CHART、SCOPE</param>
	/// <returns>成否 true:OK</returns>
	public bool GetStatus(out double ra, out double dec, out bool bgoto, out string mode)
	{
		// Counts fields that parsed in the current attempt; 4 means all of RA, DEC, GOTO and STATE
		// were read.
		int		ret   = 0;
			ra    = 0;
			dec	  = 0;
			bgoto = false;
			mode = "";

		for (int i=0; i<RETRY; i++) {
			// Reset on each attempt, so fields read on an earlier, partly bad reply are not
			// counted again.
			ret = 0;
			// Sent with bAuto true, so if another request is in progress this attempt returns
			// empty and counts as a failed try.
			string reply = SendHttpCmd(strUrl + "getstatus2", true);
			int idx = reply.IndexOf("<!--RA=");
			if (idx >= 0) {
				// Skipping the four characters of "<!--" leaves rep2 starting at "RA=", so the
				// fragment ends up as text like "RA=..&DEC=..&GOTO=..&STATE=..".
				string rep2 = reply.Substring(idx+4);
				idx = rep2.IndexOf("-->");
				if (idx >= 0) {
					reply = rep2.Substring(0, idx);
	
					string[] buf = reply.Split(new char[]{'&'});	// セパレータは & 
					// Any other number of fields fails this attempt with ret still 0.
					if(buf.Length == 4) {
						// 赤経(LongHour)の取得
						if (buf[0].IndexOf("RA="    ) == 0) {
							reply = buf[0].Substring(3);
							if (Double.TryParse(reply, out ra)) {
								ret++;
							}
						}
						// 赤緯(LongDegree)の取得
						if (buf[1].IndexOf("DEC="   ) == 0) {
							reply = buf[1].Substring(4);
							if (Double.TryParse(reply, out dec)) {
								ret++;
							}
						}
						// 途中か(1=true)
						if (buf[2].IndexOf("GOTO="  ) == 0) {
							reply = buf[2].Substring(5);
							// Only the exact text "1" means GOTO is in progress; any other value
							// is read as false and still counts as a parsed field.
							bgoto = (reply == "1");
							ret++;
						}
						// モード(INIT、USER、CHART、SCOPE)
						if (buf[3].IndexOf("STATE=") == 0) {
							mode = buf[3].Substring(6);
							ret++;
							// The loop ends early only when all four fields were read on this
							// attempt; otherwise it goes on to the next try.
							if (ret == 4) {
								// 期待通りの応答は対象ループを終了
								break;
							}
						}
					}
				}
			}
		}
		// An out value that parsed on the last attempt keeps its value even when this returns
		// false.
		return ret == 4;
	}

	/// <summary>
	/// StarBook TENのガイド状態取得コマンドを発行する
	/// </summary>
	/// <param name="guide">true:ガイド中です</param>
	/// <returns>成否 true:OK</returns>
	public bool GetGuideStatus(ref bool guide)
	{
		bool	ret = false;
		// The four identifiers must appear in this order as the four fields of the reply.
		string[] SIG = {"RA+", "RA-", "DEC+", "DEC-"};

		guide = false;

		string reply = SendHttpCmd(strUrl + "getguidestatus", false);
		int idx = reply.IndexOf("RA+=");
		if (idx >= 0) {
			string rep2 = reply.Substring(idx);
			// 25 characters is the length of "RA+=x&RA-=x&DEC+=x&DEC-=x" with one-digit values; a
			// shorter tail fails without a retry.
			if (rep2.Length >= 25) {
				reply = rep2.Substring(0, 25);

				string[] buf = reply.Split(new char[]{'&'});			// セパレータは & 
				if(buf.Length == 4) {
					for (int i=0; i<4; i++) {
						string[] dat = buf[i].Split(new char[]{'='});	// セパレータは = 
						if(dat.Length == 2) {
							if (dat[0].IndexOf(SIG[i]) == 0) {			// 情報識別子
								// 1:ガイド中
								if (dat[1] == "1") {
									guide = true;						// ガイド中
								}
								// Success depends only on the fourth field matching; the first
								// three only add to guide.
								if (i==3) {								// 4つ目の情報まで確認できれば成功
									ret = true;
								}
							}
						}
					}
				}
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENの追尾状態取得コマンドを発行する
	/// </summary>
	/// <param name="track">true:Sidereal</param>
	/// <returns>成否 true:OK</returns>
	public bool GetTrackStatus(ref bool track)
	{
		bool	ret = false;

		string reply = SendHttpCmd(strUrl + "gettrackstatus", false);
		int idx = reply.IndexOf("TRACK=");
		if (idx >= 0) {
			string rep2 = reply.Substring(idx);
			// Keeps "TRACK=" plus one character, so only a one-digit value is read.
			if (rep2.Length >= 7) {
				reply = rep2.Substring(0, 7);

				string[] dat = reply.Split(new char[]{'='});			// セパレータは = 
				if(dat.Length == 2) {
					if (dat[0].IndexOf("TRACK") == 0) {					// 情報識別子
						try {
							int spd = int.Parse(dat[1]);
							// Any non-zero digit counts as tracking; a non-numeric character makes
							// int.Parse throw, and track is then left unchanged with false
							// returned.
							track = (spd != 0);
							ret = true;
						}
						catch {
						}
					}
				}
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENにスルー速度を指示するコマンドを発行する
	/// </summary>
	/// <param name="spd">スルー速度（秒/秒）</param>
	/// <returns>成否 true:OK</returns>
	public bool SetSpeed(int spd)
	{
		bool	ret = false;
		string	cmd = strUrl + "setspeed";

		// Passed as a plain integer with no unit conversion.
		cmd = cmd + "?speed=" + spd.ToString();

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENにガイド速度を指示するコマンドを発行する
	/// </summary>
	/// <param name="dRightAscensionRate">R.A.ガイド速度率（sec/sec）</param>
	/// <param name="dDeclinationRate">DECガイド速度率（sec/sec）</param>
	/// <returns>成否 true:OK</returns>
	public bool SetPulseSpeed(double dRightAscensionRate, double dDeclinationRate)
	{
		bool	ret = false;

		// The cast truncates toward zero; for example, a rate of 0.5 becomes 1800 and 0.00041
		// becomes 1.
		int ra  = (int)(dRightAscensionRate * 3600);		// コマンドは秒スケールなので
		int dec = (int)(dDeclinationRate    * 3600);		// 3600倍する

		string cmd;
		cmd = strUrl + "setpulsespeed";
		cmd = cmd + "?ra="  + ra.ToString();
		cmd = cmd + "&dec=" + dec.ToString();

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENにガイド駆動を指示するコマンドを発行する
	/// </summary>
	/// <param name="dir">補正方向（0:赤緯＋、1:赤緯－、2:赤経＋、3:赤経－）</param>
	/// <param name="ms">未知方向の移動持会（ミリ秒）</param>
	/// <returns>成否 true:OK</returns>
	public bool MovePulse(int dir, int ms)
	{
		bool	ret = false;
		string	cmd = strUrl + "movepulse";

		// The direction and duration are passed as plain integers with no range check here.
		cmd = cmd + "?direct=" + dir.ToString();
		cmd = cmd + "&duration=" + ms.ToString();

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに移動を指示するコマンドを発行する
	/// </summary>
	/// <param name="north">北移動時間(1/1000秒).</param>
	/// <param name="south">南移動時間(1/1000秒).</param>
	/// <param name="east">東移動時間(1/1000秒).</param>
	/// <param name="west">西移動時間(1/1000秒).</param>
	/// <returns>成否 true:OK</returns>
	public bool	Move(int north, int south, int east, int west)
	{
		bool	ret = false;
		string	cmd = strUrl + "move";

		// Each value is sent as given; SetMove and the timer pass only 0 or 1 here.
		cmd = cmd + "?north=" + north.ToString();
		cmd = cmd + "&south=" + south.ToString();
		cmd = cmd + "&east="  + east.ToString();
		cmd = cmd + "&west="  + west.ToString();

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに停止を指示するコマンドを発行する
	/// </summary>
	/// <returns>成否 true:OK</returns>
	public bool Stop()
	{
		bool	ret = false;
		string	cmd = strUrl + "stop";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに初期化開始を指示するコマンドを発行する
	/// </summary>
	/// <returns>成否 true:OK</returns>
	public bool Start()
	{
		bool	ret = false;
		// bInitOff comes from the registry and adds init=off to the start command.
		string	cmd = bInitOff ?  strUrl + "start?init=off" : strUrl + "start";
			
		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに原点への移動を指示するコマンドを発行する
	/// </summary>
	/// <returns>成否 true:OK</returns>
	public bool Home()
	{
		bool	ret = false;
		string	cmd = strUrl + "home";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに緯度経度とタイムゾーンを指定するコマンドを発行する
	/// </summary>
	/// <param name="longitude">経度（度）</param>
	/// <param name="latitude">緯度（度）</param>
	/// <param name="timezone">タイムゾーン（時間）</param>
	/// <returns>成否 true:OK</returns>
	public bool SetPlace(double longitude, double latitude, int timezone)
	{
		bool	ret = false;
		// The letters carry the sign, and the values are made positive before being split into
		// degrees and minutes.
		string	ew  = (longitude >= 0) ? "E" : "W";
		string	ns  = (latitude  >= 0) ? "N" : "S";

		if (longitude < 0) {
			longitude = -longitude;
		}
		if (latitude < 0) {
			latitude = -latitude;
		}

		string cmd = strUrl + "setplace";
		int lg = (int)longitude;
		cmd = cmd + "?longitude=" + ew + lg.ToString();
		// The fraction becomes whole minutes rounded by "f0"; for example, longitude 139.75 gives
		// "E139+45" and latitude -35.5 gives "S35+30".
		longitude -= lg;
		longitude *= 60;
		cmd = cmd + "+" + longitude.ToString("f0");

		int la = (int)latitude;
		cmd = cmd + "&latitude=" + ns + la.ToString();
		latitude -= la;
		latitude *= 60;
		cmd = cmd + "+" + latitude.ToString("f0");

		// The timezone is sent as a whole number of hours.
		cmd = cmd + "&timezone=" + timezone.ToString();
		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに登録されている緯度経度タイムゾーンを返す
	/// </summary>
	/// <param name="longitude">経度を返す</param>
	/// <param name="latitude">緯度を返す</param>
	/// <param name="timezone">タイムゾーンを返す</param>
	/// <returns>成否 true:OK</returns>
	public bool GetPlace(out double longitude, out double latitude, out int timezone)
	{
		int			ret = 0;
		longitude   = 0;
		latitude    = 0;
		timezone    = 0;

		for (int i=0; i<RETRY; i++) {
			ret = 0;
			string reply = SendHttpCmd(strUrl + "getplace", false);
			int idx = reply.IndexOf("longitude=");
			if (idx >= 0) {
				string rep2 = reply.Substring(idx);
				idx = rep2.IndexOf("timezone=");
				if (idx >= 0) {
					// Keeps the text from "longitude=" up to two characters after "timezone=", so
					// a timezone of up to two characters is read, for example
					// "longitude=E139+45&latitude=N35+40&timezone=9".
					reply = rep2.Substring(0, idx+11);
					string[] buf = reply.Split(new char[]{'&'});				// セパレータは & 
					if(buf.Length == 3) {
						if (buf[0].IndexOf("longitude=") == 0) {
							// Index 10 is the E/W letter just after the ten characters of
							// "longitude=", and the degrees+minutes text starts at 11.
							int ew = buf[0][10];
							reply = buf[0].Substring(11);
							string[] dat = reply.Split(new char[]{'+'});		// セパレータは + 
							double min;
							if(dat.Length == 2) {
								if (Double.TryParse(dat[0], out longitude) && Double.TryParse(dat[1], out min)) {
									// Minutes are folded into decimal degrees; for example,
									// "139+45" gives 139.75, made negative for W.
									longitude += min/60;
									if (ew == 'W') {
										longitude = -longitude;
									}
									ret++;
								}
							}
						}
						if (buf[1].IndexOf("latitude="  ) == 0) {
							// "latitude=" is nine characters, so the N/S letter sits at index 9
							// and the number starts at 10.
							int ns = buf[1][9];
							reply = buf[1].Substring(10);
							string[] dat = reply.Split(new char[]{'+'});		// セパレータは + 
							double min;
							if(dat.Length == 2) {
								if (Double.TryParse(dat[0], out latitude) && Double.TryParse(dat[1], out min)) {
									latitude += min/60;
									if (ns == 'S') {
										latitude = -latitude;
									}
									ret++;
								}
							}
						}
						if (buf[2].IndexOf("timezone="  ) == 0) {
							reply = buf[2].Substring(9);
							if (Int32.TryParse(reply, out timezone)) {
								ret++;
								// Breaks only when all three fields parsed on this attempt; the
								// break sits inside the timezone check because that field is read
								// last.
								if (ret == 3) {
									// 期待通りの応答は対象ループを終了
									break;
								}
							}
						}
					}
				}
			}
		}
		return ret == 3;
	}

	/// <summary>
	/// StarBook TENに日時を指定するコマンドを発行する
	/// </summary>
	/// <param name="tm">世界時</param>
	/// <returns>成否 true:OK</returns>
	public bool SetTime(DateTime tm)
	{
		bool	ret = false;

		int[] val = {
			tm.Year,
			tm.Month,
			tm.Day,
			tm.Hour,
			tm.Minute,
			tm.Second
		};

		string cmd = strUrl + "settime";
		cmd += "?TIME=";
		// Each part is zero-padded to at least two digits and joined with "+", giving
		// "YYYY+MM+DD+hh+mm+ss".
		for (int i=0; i<6; i++) {
			if (i > 0) {
				cmd += "+";
			}
			cmd += val[i].ToString("d2");
		}

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// 現在日時を返す
	/// </summary>
	/// <param name="tm">取得した世界時</param>
	/// <returns>成否 true:OK</returns>
	public bool GetTime(ref DateTime tm)
	{
		int			ret = 0;
		// Filled with the local clock first, so a failed read leaves the PC's local time in tm.
		tm = DateTime.Now;

		for (int i=0; i<RETRY; i++) {
			ret = 0;
			string reply = SendHttpCmd(strUrl + "gettime", false);
			int idx = reply.IndexOf("TIME=");
			if (idx >= 0) {
				string rep2 = reply.Substring(idx);
				// 24 characters is "TIME=" plus the 19-character "YYYY+MM+DD+hh+mm+ss" form; a
				// shorter tail fails this attempt.
				if (rep2.Length >= 24) {
					reply = rep2.Substring(0, 24);
					string[] buf = reply.Split(new char[]{'='});				// セパレータは = 
					if(buf.Length == 2) {
						if (buf[0].IndexOf("TIME") == 0) {						// 情報識別子
							string[] dat = buf[1].Split(new char[]{'+'});		// セパレータは +
							if(dat.Length == 6) {
								int[] val = new int[6];
								for (int j=0; j<6; j++) {
									if (Int32.TryParse(dat[j], out val[j])) {
										ret++;
									}
								}
								// A DateTime is built only when all six parts parse; out-of-range
								// parts such as month 13 make the constructor throw, and nothing
								// here catches that.
								if (ret == 6) {
									tm = new DateTime(val[0], val[1], val[2], val[3], val[4], val[5]);
									break;
								}
							}
						}
					}
				}
			}
		}

		return ret == 6;
	}

	/// <summary>
	/// StarBook TENからファームウェアのバージョンを取得する
	/// </summary>
	/// <param name="ver">ファームウェアのバージョン</param>
	/// <returns>成否 true:OK</returns>
	public bool	GetFirmewareVersion(ref int ver)
	{
		bool	ret1 = false;
		ver = 0;

		string reply = SendHttpCmd(strUrl + "version", false);
		int idx = reply.IndexOf("VERSION=");
		if (idx >= 0) {
			string rep2 = reply.Substring(idx);
			// Keeps "VERSION=" plus four characters, so a value like "2.10" is read.
			if (rep2.Length >= 12) {
				reply = rep2.Substring(0, 12);

				string[] buf = reply.Split(new char[]{'='});				// セパレータは = 
				if(buf.Length == 2) {
					if (buf[0].IndexOf("VERSION") == 0) {
						try {
							// Scaled by 100 and truncated, so "2.10" gives 210; a value that
							// double.Parse cannot read yields 0 and false.
							ver = (int)(double.Parse(buf[1])*100);			// 最終バージョンデータへの変換
							ret1 = true;
						}
						catch {
							ver = 0;
						}
					}
				}
			}
		}

		return ret1;
	}

	/// <summary>
	/// StarBook TENから架台のタイプを取得する
	/// </summary>
	/// <param name="code">架台タイプ</param>
	/// <returns>成否 true:OK</returns>
	public bool	GetMountCode(ref int code)
	{
		bool	ret = false;
		// -1 is the failure value and is written to nMountCode below when the reply cannot be
		// read.
		code = -1;

		string reply = SendHttpCmd(strUrl + "getmountcode", false);
		int idx = reply.IndexOf("MOUNTCODE=");
		if (idx >= 0) {
			string rep2 = reply.Substring(idx);
			if (rep2.Length >= 11) {
				// "MOUNTCODE=" is ten characters; when the character at index 11 is '-', one
				// character after "=" is kept, otherwise two.
				if (rep2[11] == '-') {
					reply = rep2.Substring(0, 11);
				}
				else {
					reply = rep2.Substring(0, 12);
				}
				string[] buf = reply.Split(new char[]{'='});				// セパレータは = 
				if(buf.Length == 2) {
					if (buf[0].IndexOf("MOUNTCODE") == 0) {
						try {
							code = int.Parse(buf[1]);						// 架台タイプ
							ret = true;
						}
						catch {
							code = -1;
						}
					}
				}
			}
		}

		// Stored on success and on failure alike, so nMountCode always holds the result of the
		// latest call.
		nMountCode = code;
		// ログ出力
		SysLog.WriteLog(0, "GetMountCode", "nMountCode:" + nMountCode.ToString());

		return ret;
	}

	/// <summary>
	/// StarBook TENに指定した赤道座標についての pierSide を計算させ
	/// </summary>
	/// <param name="ra">赤経(LongHour)</param>
	/// <param name="dec">赤緯(LongDegree)</param>
	/// <returns>pierSide 0:pierEast 1:pierWest</returns>
	public ASCOM.DeviceInterface.PierSide CalcSideOfPier(double ra, double dec)
	{
		ASCOM.DeviceInterface.PierSide	ret  = ASCOM.DeviceInterface.PierSide.pierUnknown;		// -1 = unknown
		string							cmd  = strUrl + "calc_sideofpier";

		// Invariant culture keeps the decimal point a dot in the URL whatever the PC locale.
		cmd = cmd + "?ra="  + ra.ToString(CultureInfo.InvariantCulture);
		cmd = cmd + "&dec=" + dec.ToString(CultureInfo.InvariantCulture);

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			int idx = reply.IndexOf("PIERSIDE=");
			if (idx >= 0) {
				string rep2 = reply.Substring(idx);
				// ログ出力
				SysLog.WriteLog(0, "CalcSideOfPier", "Recive:" + rep2);
				// Ten characters are "PIERSIDE=" plus one digit.
				if (rep2.Length >= 10) {
					reply = rep2.Substring(0, 10);

					string[] buf = reply.Split(new char[]{'='});				// セパレータは = 
					if(buf.Length == 2) {
						if (buf[0].IndexOf("PIERSIDE") == 0) {					// 情報識別子
							try {
								// A value of 1 maps to pierEast and any other number to pierWest;
								// a parse failure moves on to the next attempt, leaving
								// pierUnknown if every attempt fails.
								ret = (short.Parse(buf[1])==1) ? ASCOM.DeviceInterface.PierSide.pierEast : ASCOM.DeviceInterface.PierSide.pierWest;
							}
							catch {
								ret = ASCOM.DeviceInterface.PierSide.pierUnknown;
								continue;
							}
							break;
						}
					}
				}
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENの pierSide を返す
	/// </summary>
	/// <returns>pierSide 0:pierEast 1:pierWest</returns>
	public ASCOM.DeviceInterface.PierSide GetPierSide()
	{
		// Stays pierUnknown unless some attempt returns a readable one-digit PIERSIDE value.
		ASCOM.DeviceInterface.PierSide	ret  = ASCOM.DeviceInterface.PierSide.pierUnknown;		// -1 = unknown
		string							cmd  = strUrl + "get_pierside";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			int idx = reply.IndexOf("PIERSIDE=");
			if (idx >= 0) {
				string rep2 = reply.Substring(idx);
				// ログ出力
				SysLog.WriteLog(0, "GetPierSide", "Recive:" + rep2);
				if (rep2.Length >= 10) {
					reply = rep2.Substring(0, 10);

					string[] buf = reply.Split(new char[]{'='});				// セパレータは = 
					if(buf.Length == 2) {
						if (buf[0].IndexOf("PIERSIDE") == 0) {					// 情報識別子
							try {
								// Same mapping as CalcSideOfPier: 1 is pierEast and any other
								// number pierWest.
								ret = (short.Parse(buf[1])==1) ? ASCOM.DeviceInterface.PierSide.pierEast : ASCOM.DeviceInterface.PierSide.pierWest;
							}
							catch {
								ret = ASCOM.DeviceInterface.PierSide.pierUnknown;
								continue;
							}
							break;
						}
					}
				}
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENの pierSide を設定する
	/// </summary>
	/// <param name="pier">0:pierEast 1:pierWest</param>
	/// <returns>成否 true:OK</returns>
	public bool SetPierSide(ASCOM.DeviceInterface.PierSide pier)
	{
		bool							ret  = false;
		// pierEast is sent as "1"; pierWest and pierUnknown are both sent as "0".
		string							side = (pier == ASCOM.DeviceInterface.PierSide.pierEast) ? "1" : "0";
		string							cmd  = strUrl + "set_pierside?pierside=" + side;

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				// ログ出力
				SysLog.WriteLog(0, "SetPierSide", "Recive:OK");
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook の axis を駆動する
	/// </summary>
	/// <param name="axis">0:Primary 1:Secondary</param>
	/// <param name="rate">rate = 0以下 で停止</param>
	/// <returns>成否 true:OK</returns>
	public bool MoveAxis(ASCOM.DeviceInterface.TelescopeAxes axis, double rate)
	{
		bool							ret  = false;
		// axisPrimary is sent as "0"; any other axis, including a tertiary axis, is sent as "1".
		string							ax   = (axis == ASCOM.DeviceInterface.TelescopeAxes.axisPrimary)     ? "0" : "1";
		float							rt   = (float)rate;
		// The rate is formatted with the invariant culture, so the URL always uses a dot as the
		// decimal separator.
		string							cmd  = strUrl + "move_axis?axis=" + ax + "&rate=" + rt.ToString(CultureInfo.InvariantCulture);


		// ログ出力
		SysLog.WriteLog(0, "MoveAxis", cmd);
		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				// ログ出力
				SysLog.WriteLog(0, "MoveAxis", "Recive:OK");
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// Parkポジションをセットする
	/// </summary>
	/// <returns>成否 true:OK</returns>
	public bool SetPark()
	{
		bool							ret  = false;
		string							cmd  = strUrl + "set_park";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				// ログ出力
				SysLog.WriteLog(0, "SetPark", "Recive:OK");
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// Parkポジションへ移動する
	/// </summary>
	/// <returns>成否 true:OK</returns>
	public bool Park()
	{
		bool							ret  = false;
		string							cmd  = strUrl + "goto_park";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				// ログ出力
				bPark = true;
				SysLog.WriteLog(0, "Park", "Recive:OK");
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// Parkから回復する
	/// </summary>
	/// <returns>成否 true:OK</returns>
	public bool UnPark()
	{
		bool							ret  = false;
		string							cmd  = strUrl + "unpark";

		for (int i=0; i<RETRY; i++) {
			string reply = SendHttpCmd(cmd, false);
			if (reply.IndexOf("<!--OK-->") >= 0) {
				// ログ出力
				bPark = false;
				SysLog.WriteLog(0, "UnPark", "Recive:OK");
				ret = true;
				break;
			}
		}
		return ret;
	}

	/// <summary>
	/// StarBook TENに現在の高度、方位角情報取得コマンド発行する
	/// </summary>
	/// <param name="alt">-90 〜 90 で応答</param>
	/// <param name="az">度　0 = North で 90 = East</param>
	/// <returns>成否 true:OK</returns>
	public bool GetAltAz(out double alt, out double az)
	{
		int		ret   = 0;
			alt = 0;
			az  = 0;

		for (int i=0; i<RETRY; i++) {
			ret = 0;
			string reply = SendHttpCmd(strUrl + "getaltaz", false);

			// ログ出力
			SysLog.WriteLog(0, "GetAltAz str:", reply);

			int idx = reply.IndexOf("altitude=");
			if (idx >= 0) {
				string rep2 = reply.Substring(idx);
				// The fields are taken from "altitude=" up to the OK marker, so a reply without
				// "<!--OK-->" fails this attempt even if the values are present.
				idx = rep2.IndexOf("<!--OK-->");
				if (idx >= 0) {
					reply = rep2.Substring(0, idx);

					// ログ出力
					SysLog.WriteLog(0, "GetAltAz", reply);

					string[] buf = reply.Split(new char[]{'&'});			// セパレータは & 
					if(buf.Length == 2) {
						// 高度情報の取得の取得
						if (buf[0].IndexOf("altitude=") == 0) {
							reply = buf[0].Substring(9);
							if (Double.TryParse(reply, out alt)) {
								ret++;
							}
						}
						// 方位角情報取得
						if (buf[1].IndexOf("azimuth="  ) == 0) {
							reply = buf[1].Substring(8);
							if (Double.TryParse(reply, out az)) {
								ret++;
							}
						}
					}
				}
			}
			// The break sits outside the field checks, so any attempt with both values parsed ends
			// the loop.
			if (ret == 2) {
				// 期待通りの応答は対象ループを終了
				break;
			}
		}

		//  ログ出力
		#pragma warning disable 618
		SysLog.WriteLog(0, "GetAltAz", "Alt:" + alt.ToString() + " Az:" + az.ToString());
		#pragma warning restore 618

		return ret == 2;
	}

	/// <summary>
	/// レジストリから条件を読み込む
	/// </summary>
	public void LoadRegistry()
	{
		// Opened read-only; if the key does not exist, every setting keeps its current value and
		// strUrl stays empty.
		RegistryKey regkey = Registry.CurrentUser.OpenSubKey("Software\\ASCOM\\Driver\\Telescope\\StarBookTEN", false);
		if (regkey != null) {
			strUrl = (string)regkey.GetValue("Url", "http://169.254.0.2/");
			// SaveLog is read as an integer because SaveRegistry stores it as a DWord, and only 1
			// turns logging on.
			int log = (int)regkey.GetValue("SaveLog", 0);
			// These two flags are read as strings, matching SaveRegistry, where SetValue with a
			// bool stores its text "True" or "False".
			string chkfw = (string)regkey.GetValue("CheckFirmeware", "False");
			bChkFirme = (chkfw == "True");
			bSaveLog = (log == 1);
			string init = (string)regkey.GetValue("InitOff", "False");
			bInitOff = (init == "True");
			regkey.Close();
		}
	}

	/// <summary>
	/// 現在の条件をレジストリに保存する
	/// </summary>
	public void	SaveRegistry()
	{
		// CreateSubKey opens the key or makes it, so saving works on a first run.
		RegistryKey regkey = Registry.CurrentUser.CreateSubKey("Software\\ASCOM\\Driver\\Telescope\\StarBookTEN");
		regkey.SetValue("Url", strUrl);
		int log = bSaveLog ? 1 : 0;
		regkey.SetValue("SaveLog", log, RegistryValueKind.DWord);
		regkey.SetValue("CheckFirmeware", bChkFirme);
		regkey.SetValue("InitOff", bInitOff);
		regkey.Close();
	}

	/// <summary>
	/// デリゲート型の宣言
	/// </summary>
	private delegate void WorkerDelegate(string message);

	/// <summary>
	/// StarBook TENにHTTPコマンド送信を行う
	/// </summary>
	/// <param name="cmd">StarBook TENへのコマンド</param>
	/// <param name="bAuto">自動発行は[true],手動発行は[false]</param>
	/// <returns>受信文字列</returns>
	public string	SendHttpCmd(string cmd, bool bAuto)
	{
		// 通信の重複実行を防止する
		if (bBusy && bAuto) {
			// ログ出力
			SysLog.WriteLog(0, "SendHttpCmd", "Status Check returned by busy");
			// Status polls skip rather than queue when a request is in progress; callers see an
			// empty reply and count the attempt as failed.
			return "";
		}
		// 通信が長引く場合(TIMEOVER秒まで待つ)
		DateTime dt = DateTime.Now.AddSeconds(TIMEOVER);
		// busyが外れるまで待ち
		while (bBusy){
			// Pumps Windows messages while waiting, so a call made from the UI thread keeps the
			// window responsive for up to TIMEOVER seconds.
			Application.DoEvents();
			Thread.Sleep(50);			// 50ms
			if (DateTime.Now > dt) {
				// ログ出力
				SysLog.WriteLog(0, "SendHttpCmd", "Cannot transmit by Busy " + cmd);
				// After the wait runs out, bBusy is still set, so the send below is skipped and an
				// empty string is returned.
				break;
			}
		}

		// ログ出力
		if (!bAuto) {
			// Status polls are left out of the log so the periodic getstatus2 calls do not fill
			// it.
			SysLog.WriteLog(0, "SendHttpCmd", cmd);
		}

		// Stays empty when the send is skipped, which callers treat like any other failed reply.
		string reply = "";

		// 通信の重複を防止する
		if(!bBusy) {
			try {
				// Set before the request is built so other callers already see this one as in
				// progress.
				bBusy = true;

				// Shift-JISエンコーディングオブジェクトの取得
				Encoding encSJIS = Encoding.GetEncoding("Shift_JIS");

				// プロキシを使わずにリクエストを作成
				WebRequest http = WebRequest.Create(cmd);
				// A null proxy sends the request straight to the controller address, bypassing any
				// system proxy.
				http.Proxy = null;
				// Covers the connection and waiting for the response; a slower controller raises
				// an exception, which becomes "TimeOver".
				http.Timeout = 3000;					// 3秒でTimeover

				// HTTP応答情報を保存するWebResponseの参照を取得
				WebResponse res = http.GetResponse();

				// サーバからの応答ストリームを取得
				Stream reader = res.GetResponseStream();

				// Replies are decoded as Shift_JIS text before callers search them.
				StreamReader msgReader = new StreamReader(reader, encSJIS);
				// テキスト出力
				reply = msgReader.ReadToEnd();
				// The reader, stream and response are closed only on success; after an exception
				// they are left to be released by garbage collection.
				msgReader.Close();
				reader.Close();
				res.Close();
			}
			catch {
				// Every exception, not only a timeout, gives this text, and no caller treats it as
				// success.
				reply = "TimeOver";
			}
			finally {
				// ビジー解除
				bBusy = false;
			}
		}

		// Returns the whole body; each caller takes its own fragment out of it.
		return reply;
	}
}
}
