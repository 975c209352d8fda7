/*
 * Exchanges text commands and replies with a device over UDP on port 60023, using the IP address
 * stored in the registry. udpConnect binds a local socket and starts one asynchronous receive, and
 * sendCommand sends through that same socket. ReceiveCallback stores the first line of the reply
 * in strRxData, closes the socket and then raises bRxReady. Calling udpConnect before sendCommand
 * lets the reply reach the listening socket.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Sockets;

namespace ASCOM.GarriRia {
    class UdpCom {
        /// <summary>
        /// Read once when the object is built; if the registry value is missing, the fallback
        /// address is used.
        /// </summary>
        private String strIpAdrs = (string)Microsoft.Win32.Registry.GetValue(@"HKEY_CURRENT_USER\Software\ASCOM\Driver\Telescope\GarriRia", "IP Address", null) ?? "192.168.6.1";
        // UDPクライアント

        private UdpClient udpClient = null;

        public String strRxData;
        /// <summary>
        /// Only ReceiveCallback sets this, and only after a reply has been read, so error paths
        /// leave it unchanged.
        /// </summary>
        public bool bRxReady = false;
        private int nSeqNo = 0;
        public UdpCom() {
        }

        //------------------------------------------------------------------
        // UDP

        public bool checkUdp() {
            if (udpClient == null) {
                return false;
            }
            else
            {
                return true;
            }
        }

        public void udpConnect() {
            // A second call while a socket is open does nothing, so no second receive is started.
            if(udpClient != null) {
                return;
            }
            IPAddress IpAdr = IPAddress.Parse(strIpAdrs);
            IPEndPoint localEP = new IPEndPoint(IPAddress.Any, 60023);
            udpClient = new UdpClient(localEP);
            udpClient.Client.SendTimeout = 300;
            udpClient.Client.ReceiveTimeout = 300;

            // Only one receive is queued, so each connect yields at most one reply.
            udpClient.BeginReceive(ReceiveCallback, udpClient);
            SysLog.WriteLog(0, "UDP udpConnect", "Start Recive, " + nSeqNo++);
        }

        /// <summary>
        /// 受信処理
        /// </summary>
        private void ReceiveCallback(IAsyncResult ar) {
            UdpClient udpClient = (UdpClient)ar.AsyncState;
            IPEndPoint remoteEP = null;

            byte[] buff;
            try {
                buff = udpClient.EndReceive(ar, ref remoteEP);
            } catch (SocketException se) {
                Console.WriteLine("受信エラー({0}/{1})", se.Message, se.ErrorCode);
                SysLog.WriteLog(0, "UDP ReceiveCallback", "受信エラー(" + se.Message+ ", " + se.ErrorCode + ", " + nSeqNo++);
                // A socket error closes the client; a disposed socket is already closed, so that
                // path only logs.
                udpClose();
                return;
            } catch (ObjectDisposedException) {
                Console.WriteLine("Socketは閉じられています。");
                SysLog.WriteLog(0, "UDP ReceiveCallback", "Socketは閉じられています, " + nSeqNo++);
                return;
            }

            //byte配列をstringに変換
            string returnData = System.Text.Encoding.UTF8.GetString(buff);

            // Replies of six characters or fewer count as errors: "OK\r\n" (4) gives an empty
            // strRxData. "ABC123\r\n" (8) finds CRLF at 6 and gives "ABC123".
            if (returnData.Length <= 6) {
                strRxData = "";
                SysLog.WriteLog(0, "UDP ReceiveCallback err", "Rx Err>" + returnData);
            }
            else {
                int nCi = returnData.IndexOf("\r\n");
                if (nCi < 0) {
                    nCi = returnData.Length;
                }
                strRxData = returnData.Substring(0, nCi);
                SysLog.WriteLog(0, "UDP ReceiveCallback ok", "Rx>" + strRxData);
            }
            // Closing before setting the flag means a caller that sees bRxReady must call
            // udpConnect again for the next reply.
            udpClose();
            bRxReady = true;
        }


        //送信
        public void sendCommand(String cmd) {
            //文字列をByte型配列に変換
            byte[] sendBytes = Encoding.UTF8.GetBytes(cmd);

            // Without udpConnect, a new socket is created here that has no receive started on it.
            if (udpClient == null) {
                udpClient = new UdpClient();
            }

            udpClient.BeginSend(sendBytes, sendBytes.Length, strIpAdrs, 60023, SendCallback, udpClient);
        }

        private void SendCallback(IAsyncResult ar) {
            UdpClient udpClient = (UdpClient)ar.AsyncState;

            try {
                udpClient.EndSend(ar);
            } catch (SocketException se) {
                Console.WriteLine("送信エラー({0}/{1})", se.Message, se.ErrorCode);
                SysLog.WriteLog(0, "UDP SendCallback", "送信エラー(" + se.Message + ", " + se.ErrorCode + ", " + nSeqNo++);
            } catch (ObjectDisposedException) {
                Console.WriteLine("Socketは閉じられています。");
                SysLog.WriteLog(0, "UDP SendCallback", "Socketは閉じられています, " + nSeqNo++);
            }
        }

        //クローズ
        public void udpClose() {
            if (udpClient != null) {
                udpClient.Close();
                // Clearing the field lets udpConnect and checkUdp detect the closed state.
                udpClient = null;

                SysLog.WriteLog(0, "UDP udpClose", "udpClient Close, " + nSeqNo++);
            }
        }
    }
}
