/*
 * Uploads a firmware image from clsLoadFile to the Wireless Unit over the shared TcpCom link, one
 * step per 10 ms timer tick. Start loads the file and sets nProcsSeqence to 1.
 * analyzaResponseStrings then queries the version and sends numbered 128-byte blocks from 0x803F
 * down to 0x8000, each answered with OK2 or NG. It then sends addressed 128-byte records, each
 * confirmed by an echoed $SYUPD reply, and closes with $SYUPD=00000000. States 20 to 23 print the
 * outcome, and state 30 prints statistics and stops the timer.
 */
using System.Text;
using System.Windows.Forms;

namespace ASCOM.GarriRia
{
	public partial class frmUpdate : Form
	{
        /// <summary>
        /// Block sends get nRetry = RETRY - 1 = 2 and give up once --nRetry &gt; 0 fails, so each
        /// block goes out at most twice before state 22.
        /// </summary>
        const int RETRY = 3;
        const double TIMEOVER = 5;
        /// <summary>
        /// Reply wait budget in timer ticks; nWaitCt is reset to it before each wait.
        /// </summary>
        private int WAITCT = 50;
		private TcpCom tcpcom = TcpCom.GetInstance();
		private int nProcsSeqence;
		private clsLoadFile loadfile = new clsLoadFile();
		private int nBlockNo;
		private int nSubNo;
		private int nAddress;
		private string strBlockNo;
		private string strErrBlockNo;
		private int nWaitCt;
		private int nRetry;
		/// <summary>
		/// Set by one unrecognised $SYUPD reply; a second one in a row is parsed as the address to
		/// resume from.
		/// </summary>
		private bool bSendSyupdQ = false;
		private static string strRx;
		private bool bBusy;
		private bool bError;
		private int nBlockSize;
		private int nBlockSizeNo;
		private bool bConnectMode;
		private string strSendCmd;
		private int nSendBlock;
		private int nSyUpd;
		private int nCtRetry;
		private int nMaxRetry;
		private System.DateTime tmStart;
		private static bool bRxStat = false;
		private delegate void SetTextCallback(string text);

		public frmUpdate()
		{
			InitializeComponent();
			btnOk.Enabled = false;
		}

		/// <summary>
		/// Acts only if TcpCom already reports a connection, so the first tick just prints the
		/// connected message.
		/// </summary>
		private void btnStart_Click(object sender, System.EventArgs e)
		{
			if (tcpcom.GetTcpConnectStat()) {
				bConnectMode = true;
				nWaitCt = WAITCT;
				timer.Interval = 10;
				timer.Enabled = true;
				// On a negative error code nProcsSeqence keeps its old value; from 0 or 31 the
				// default branch moves to 30, which stops the timer again.
				int ret = loadfile.readSformDataFile();
				if (ret >= 0) {
					nProcsSeqence = 1;
				} else {
					string[] msg = { "Unknown error!!!",
						"S record error!",
						"Address out of range error!",
						"Format error!",
						"File checksum error!",
						"File name record error!",
					};
					ret = -ret;
					if (ret < 0 && ret > 5) {
						ret = 0;
					}
					txtRecived.AppendText("\r\n" + msg[ret] + "\r\n");
				}
			}
		}

		/// <summary>
		/// Ticks poll the connection while bConnectMode is set, then run one state-machine step
		/// each.
		/// </summary>
		private void timer_Tick(object sender, System.EventArgs e)
		{
			if (bConnectMode) {
				if (tcpcom.GetTcpConnectStat()) {
					txtRecived.AppendText("Connected to Wireless Unit.\r\n");
					bConnectMode = false;
					btnStart.Enabled = true;
				} else {
					if ((--nWaitCt) <= 0) {
						txtRecived.AppendText("Could not connect to the Wireless Unit.\r\n");
						bConnectMode = false;
					}
				}
			} else {
				analyzaResponseStrings();
			}
		}


		private void analyzaResponseStrings()
		{
			int retry = 0;
			string[] rxs;
			uint workinglimit = 0;
			switch (nProcsSeqence) {
				case 1:
					bRxStat = false;
					tcpcom.SendCmd("$SYVER?");
					nProcsSeqence = 2;
					nWaitCt = WAITCT;
					tmStart = System.DateTime.Now;
					break;
				case 2:
					// Only a reply whose part before '=' is $SYVER moves on; waiting ends after
					// WAITCT empty reads.
					strRx = tcpcom.ReciveData(500);
					if (strRx.Length > 0) {
						rxs = strRx.Split('=');
						if (rxs[0].Equals("$SYVER")) {
							tcpcom.client.nWait = 200;
							tcpcom.nWaitAck = 100;
							nBlockNo = 0x8040 - 1;
							nProcsSeqence = 3;
							bBusy = false;
							bError = false;
							txtRecived.AppendText("Wireless Unit: " + rxs[1] + "\r\n");
							txtRecived.AppendText("New Version: " + loadfile.strVersion + "\r\n");
							bBusy = false;
							bError = false;
							nBlockSize = 0;
							// Counts the 128-byte positions below SIZE2kB that checkBlunk(i)
							// accepts; state 7 advances the bar once per confirmed record.
							for (int i = 0; i < clsLoadFile.SIZE2kB; i += 128) {
								if (loadfile.checkBlunk(i)) {
									nBlockSize++;
								}
							}
							nBlockSizeNo = 0;
							this.prgUpdate.Minimum = 0;
							this.prgUpdate.Maximum = nBlockSize;
							this.prgUpdate.Value = nBlockSizeNo;
							nAddress = 0;
							btnStart.Enabled = false;
						}
					} else {
						//timeout
						if ((--nWaitCt) <= 0) {
							nProcsSeqence = 21;
						}
					}
					break;
				case 3:
					if (!bBusy) {
						bBusy = true;
						// Skips blocks for which checkBlunk(false, n) is false; dropping below
						// 0x8000 ends the block phase and hands over to state 5.
						while (loadfile.checkBlunk(false, nBlockNo) == false) {
							if ((--nBlockNo) < 0x8000) {
								break;
							}
						}
						if (nBlockNo >= 0x8000) {
							txtRecived.AppendText("0x" + nBlockNo.ToString("x4") + " ");
							puts_block(false, nBlockNo);
							if (!bError) {
								nProcsSeqence = 4;
								nRetry = RETRY - 1;
								nWaitCt = WAITCT;
							} else {
								bError = false;
								nProcsSeqence = 23;
							}
						} else {
							nBlockNo = 511;
							nSubNo = 15;
							nProcsSeqence = 5;
						}
						bBusy = false;
					}
					break;
				case 4:
					// puts_block clears bRxStat and Response sets it, so this waits for a reply to
					// the block just sent.
					if (bRxStat) {
						if (strRx.Equals("OK2")) {
							nBlockNo--;
							if (nBlockNo >= 0x8000) {
								nProcsSeqence = 3;
							} else {
								nBlockNo = 511;
								nProcsSeqence = 5;
								bBusy = false;
								bError = false;
							}
						} else if (strRx.Substring(0, 2).Equals("NG")) {
							// The character after NG is read as a digit code, e.g. NG4 gives 4.
							showErrMessage(strRx[2] - '0');
							if ((--nRetry) > 0) {
								nProcsSeqence = 3;
							} else {
								nProcsSeqence = 22;
							}
						} else {
							showErrMessage(0);
							if ((--nRetry) > 0) {
								nProcsSeqence = 3;
							} else {
								nProcsSeqence = 22;
							}
						}
					} else {
						if ((--nWaitCt) <= 0) {
							nProcsSeqence = 21;
						}
					}
					break;
				case 5:
					do {
						// Finds the next position at or after nAddress, in 128-byte steps, that
						// checkBlunk accepts; none before SIZE2kB means all records are sent.
						if (loadfile.checkBlunk(nAddress)) {
							break;
						}
						nAddress += 128;
					} while (nAddress < clsLoadFile.SIZE2kB);
					if (nAddress < clsLoadFile.SIZE2kB) {
						// nRetry restarts at 100 for each record, allowing up to 99 resends.
						if (puts_block(nAddress) >= 0) {
							nProcsSeqence = 7;
							nWaitCt = WAITCT;
							nRetry = 100;
						} else {
							nProcsSeqence = 23;
						}
					} else {
						nProcsSeqence = 20;
					}
					break;
				case 6:
					// Reached only over UDP after a silent wait: asks for the unit's position and
					// reads the answer in state 7.
					nWaitCt = WAITCT;
					tcpcom.SendCmd("$SYUPD?");
					nSyUpd++;
					nCtRetry++;
					nRetry = 100;
					nWaitCt = WAITCT;
					nProcsSeqence = 7;
					if (nMaxRetry < nCtRetry) {
						nMaxRetry = nCtRetry;
					}
					break;
				case 7:
					strRx = tcpcom.ReciveData(3000);

					if (strRx.Length > 0) {
						rxs = strRx.Split('=');
						if (rxs.Length == 2) {
							if (rxs[0].Equals("$SYUPD")) {
								// Success is an echo of strBlockNo, e.g. $SYUPD=FFE00080 for
								// offset 0x80.
								if (strBlockNo.Equals(rxs[1])) {
									retry = 1;
									nRetry = 100;
									nSendBlock++;
									bSendSyupdQ = false;
								} else if (rxs[1].Equals("-5,3") || rxs[1].Equals("-7,3")) {
									nSyUpd++;
									nAddress = nAddress + 128;
									nSendBlock++;
									retry = 2;
								} else {
									if (bSendSyupdQ) {
										bSendSyupdQ = false;
										try {
											// The low 20 bits are the last accepted offset, e.g.
											// FFE00180 gives 0x180 and sending resumes at 0x200.
											workinglimit = System.Convert.ToUInt32(rxs[1], 16);
											nAddress = (int)(workinglimit & 0xFFFFF);
											nAddress += 128;
											nProcsSeqence = 5;
											nWaitCt = WAITCT;
											nRetry = 100;
										} catch (System.Exception) {
											retry = 2;
										}
									} else {
										bSendSyupdQ = true;
										retry = 2;
									}
								}
							}
							if (retry == 1) {
								nAddress = nAddress + 128;
								if (nAddress < clsLoadFile.SIZE2kB) {
									nProcsSeqence = 5;
									nBlockSizeNo++;
									this.prgUpdate.Value = nBlockSizeNo;
								} else {
									// The closing command gets longer TcpCom waits and WAITCT * 15
									// = 750 ticks.
									tcpcom.client.nWait = 1400;
									tcpcom.nWaitAck = 700;
									nProcsSeqence = 8;
									tcpcom.SendCmd("$SYUPD=00000000");
									nWaitCt = WAITCT * 15;
								}
							} else {
								if ((--nRetry) > 0) {
									nProcsSeqence = 5;
								} else {
									nProcsSeqence = 22;
								}
							}
						}
					} else {
						// No reply: over TCP the record is resent at once; over UDP the loop waits
						// WAITCT ticks and then queries through state 6.
						if (!tcpcom.bUdp) {
							if ((--nRetry) > 0) {
								nSyUpd++;
								nProcsSeqence = 5;
							} else {
								nProcsSeqence = 21;
							}
						} else {
							if ((--nWaitCt) <= 0) {
								if ((--nRetry) > 0) {
									nProcsSeqence = 6;
								} else {
									nProcsSeqence = 21;
								}
							}
						}
					}
					break;
				case 8:
					strRx = tcpcom.ReciveData(7000);

					if (strRx.Length > 0) {
						rxs = strRx.Split('=');
						retry = 0;
						if (rxs.Length == 2 && rxs[0].Equals("$SYUPD")) {
							if (rxs[1].Equals("00000000")) {
								nProcsSeqence = 20;
							} else {
								nProcsSeqence = 21;
							}
						}
					} else {
						if ((--nWaitCt) <= 0) {
							nProcsSeqence = 21;
						}
					}
					break;
				case 20:
					txtRecived.AppendText("\r\nTransfer to Wireless Unit completed.\r\n");
					txtRecived.AppendText("Try the Wi-Fi connection to the Wireless Unit again.\r\n");
					txtRecived.AppendText("---------------------------------\r\n");
					this.btnOk.Enabled = true;
					nProcsSeqence = 30;
					break;
				case 21:
					txtRecived.AppendText("\r\nTerminated because there was no response from the Wireless Unit.\r\n");
					nProcsSeqence = 30;
					break;
				case 22:
					txtRecived.AppendText("\r\nThe Wireless Unit caused an error, and although it was retried, it could not recover and ended.\r\n");
					nProcsSeqence = 30;
					break;
				case 23:
					txtRecived.AppendText("\r\nTerminated because communication with the Wireless Unit was lost.\r\n");
					nProcsSeqence = 30;
					break;
				case 30:
					showTrancerateInfo();
					// Stopping the timer ends the run; only Start enables it again.
					tcpcom.resetWait();
					timer.Enabled = false;
					btnStart.Enabled = true;
					nProcsSeqence = 31;
					break;
				default:
					nProcsSeqence = 30;
					break;
			}
		}

		/// <summary>
		/// Elapsed time runs from tmStart, set in state 1; the mm:ss format shows only the minutes
		/// and seconds components.
		/// </summary>
		private void showTrancerateInfo()
		{
			this.txtRecived.AppendText("\n" +
				"Block: " + nSendBlock +
				"  Timeout: " + nSyUpd +
				"  MaxRetry: " + nMaxRetry);
			System.TimeSpan diff;
			diff = System.DateTime.Now - tmStart;
			txtRecived.AppendText("\n" +
				"Transfer Time: " + diff.ToString("mm\\:ss"));
		}

		/// <summary>
		/// Sends $SYUPD=&lt;8 hex address&gt;,&lt;256 hex digits of 128 data
		/// bytes&gt;,&lt;checksum&gt;, where the checksum is the low byte of the sum of the four
		/// address bytes and the data bytes; strBlockNo keeps the address for state 7. Returns 0,
		/// or -1 if anything throws.
		/// </summary>
		private int puts_block(long adrs)
		{
			int ret = 0;
			try {
				StringBuilder buf = new StringBuilder(277);
				int xtsize = 128;
				buf.Append("$SYUPD=");
				long adress;
				// e.g. offset 0x80 becomes FFE00080, whose address bytes add 255+224+0+128 = 607
				// to the sum; offsets above 0xF0000 take the 0xFFF00000 prefix.
				adress = adrs | 0xFFE00000;
				if (adrs > 0xF0000) {
					adress = adrs | 0xFFF00000;
				}
				strBlockNo = string.Format(adress.ToString("X8"), new object[0]);
				buf.Append(strBlockNo + ",");
				int sum = 0;
				sum += (int)((adress >> 24) & 0xff);
				sum += (int)((adress >> 16) & 0xff);
				sum += (int)((adress >> 8) & 0xff);
				sum += (int)((adress) & 0xff);
				for (int i = 0; i < xtsize; i++) {
					byte dt = this.loadfile.getData((int)adrs + i);
					buf.Append(string.Format(dt.ToString("X2"), new object[0]));
					sum += dt;
				}
				buf.Append("," + string.Format((sum & 0xff).ToString("X2"), new object[0]));
				tcpcom.SendCmd(buf.ToString());
			} catch (System.Exception) {
				ret = -1;
			}

			return ret;
		}

		/// <summary>
		/// Sends one numbered block as unbroken hex: two block-number bytes high first, xtsize data
		/// bytes, then the low byte of their sum. Failures set bError, which state 3 checks right
		/// after the call.
		/// </summary>
		public void puts_block(
			bool b2kblk,
			int block)
		{
			bError = false;
			try {
				int sum = 0;
				int xtsize = b2kblk ? clsLoadFile.SIZE2kB : clsLoadFile.SIZE128B;
				byte[] dt = new byte[1];
				byte[] bckno = new byte[2];
				bRxStat = false;
				sum = 0;
				strSendCmd = "$SYUPD=";
				// e.g. block 0x803F gives bytes 80 and 3F, starting the sum at 191.
				bckno[0] = (byte)((block >> 8) & 0xFF);
				bckno[1] = (byte)(block & 0xFF);
				this.addData(bckno);
				sum += bckno[0];
				sum += bckno[1];
				for (int i = 0; i < xtsize; i++) {
					dt[0] = (byte)this.loadfile.getData(b2kblk, block, i);
					this.addData(dt);
					sum += dt[0];
				}
				dt[0] = (byte)(sum & 0xFF);
				this.addData(dt);
				tcpcom.SendCmd(strSendCmd);
			} catch (System.Exception) {
				bError = true;
			}
		}

		private void addData(byte[] dt)
		{
			// BitConverter.ToString gives dash-separated pairs such as 80-3F; removing the dashes
			// leaves 803F.
			string str = System.BitConverter.ToString(dt);
			strSendCmd += str.Replace("-", string.Empty);
		}

		private void showErrMessage(int err)
		{
			string[] msg = { "Unknown error!!!",
				"ブロック番号データのタイムアウトエラー",
				"2048個データのタイムアウトエラー",
				"チェックサムデータのタイムアウトエラー",
				"チェックサムエラー",
				"FROMの消去エラー",
				"FROMの書込エラー",
			 };

			if (err <= 0 || err > 6) {
				err = 0;
				txtRecived.AppendText("\r\n" + strRx);
			}
			txtRecived.AppendText("\r\n" + msg[err] + "\r\n");
		}

		/// <summary>
		/// Prints a block's first and last eight bytes to the console with an address: 0x800 × (511
		/// − blkno) for 2 kB blocks, e.g. 510 gives 0x800; 128 × the low six bits otherwise, e.g.
		/// 0x8041 gives 0x80.
		/// </summary>
		private void showDebugData(
			bool b2kblk,
			int blkno
			)
		{
			string msg = "";
			uint unit2k;
			uint adrs2k;
			int i;

			uint work;
			uint adress;
			int j;

			if (b2kblk) {
				unit2k = 0x0800;
				adrs2k = unit2k * (uint)(511 - blkno);
				msg = blkno.ToString("d3") + " - " + adrs2k.ToString("x6") + ": ";
				for (i = 0; i < 8; i++) {
					msg += this.loadfile.getData(b2kblk, blkno, i).ToString("x2") + " ";
				}
				msg += "   ";
				for (i = 2040; i < 2048; i++) {
					msg += this.loadfile.getData(b2kblk, blkno, i).ToString("x2") + " ";
				}
			} else {
				work = 128;
				adress = work * (uint)((blkno & 0x3F) + 0x00);
				msg = blkno.ToString("x4") + " - " + adress.ToString("x4") + ": ";
				for (j = 0; j < 8; j++) {
					msg += this.loadfile.getData(b2kblk, blkno, j).ToString("x2") + " ";
				}
				msg += "   ";
				for (j = 120; j < 128; j++) {
					msg += this.loadfile.getData(b2kblk, blkno, j).ToString("x2") + " ";
				}
			}
			System.Console.WriteLine(msg);
		}

		private void Response(string text)
		{
			// InvokeRequired required compares the thread ID of the
			// calling thread to the thread ID of the creating thread.
			// If these threads are different, it returns true.
			if (this.textBox.InvokeRequired) {
				SetTextCallback d = new SetTextCallback(Response);
				// Re-enters on the UI thread, where the timer's state machine also runs, so strRx
				// and bRxStat are written there.
				this.Invoke(d, new object[] { text });
			} else {
				strRx = text;
				bRxStat = true;
				System.Console.WriteLine("Response: " + strRx);
			}
		}

		private void btnOk_Click(object sender, System.EventArgs e)
		{
			Dispose();
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			Dispose();
		}
	}
}
