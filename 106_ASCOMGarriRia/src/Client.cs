/*
 * Wraps one TCP link as a byte-level client. SetConnectInfo stores the address, port and timeouts,
 * and it must run before Connect, which opens a TcpClient and applies those timeouts to its
 * stream. Send and Receive then use that stream, and Disconnect closes it. m_connected is true
 * after a successful Connect and goes false on Disconnect or on any write or non-timeout read
 * failure. Each Receive also sets m_recive_err, and MakeTeleLog turns received bytes into a hex
 * string for logging.
 */
using System;
using System.IO;
using System.Text;
using System.Net.Sockets;

namespace ASCOM.GarriRia
{
    public class Client
    {
        public int nWait = 100;

        string m_serverAddress;
        int m_serverPort;
        int m_readTimeout;
        int m_writeTimeout;

        /// <summary>
        /// Callers poll this to see whether the link is still usable, since Send and Receive report
        /// failure only through these flags and their return values.
        /// </summary>
        public bool m_connected;
        /// <summary>
        /// Set by every Receive call: true when the read returned zero bytes, timed out or failed.
        /// </summary>
        public bool m_recive_err;

        private TcpClient m_client;
        private NetworkStream m_tcpStream;

        //--------------------------------------------------------------------------
        // Connectのための情報を登録しておく
        public bool SetConnectInfo(string serverAddress, int serverPort, int readTimeout = 1000, int writeTimeout = 1000)
        {
            m_serverAddress = serverAddress;
            m_serverPort = serverPort;
            m_readTimeout = readTimeout;
            m_writeTimeout = writeTimeout;
            // New settings mark the link as not connected, but any client that is already open is
            // left as it is here.
            m_connected = false;

            return true;
        }

        //--------------------------------------------------------------------------
        // 接続
        public bool Connect()
        {
            bool ret = false;

            try
            {
                Console.WriteLine("接続します ...");
                // The constructor resolves the host and connects synchronously. Any failure throws
                // into the catch below, so ret stays false.
                m_client = new TcpClient(m_serverAddress, m_serverPort);
                Console.WriteLine("接続しました");
                ret = true;
                m_connected = true;

                m_tcpStream = m_client.GetStream();
                // Timeouts are in milliseconds. Receive replaces the read timeout on every call.
                m_tcpStream.ReadTimeout = m_readTimeout;
                m_tcpStream.WriteTimeout = m_writeTimeout;

            }
            catch (Exception e)
            {
                Console.WriteLine("ERROR !!!" + e.Message);
            }

            return ret;
        }

        //--------------------------------------------------------------------------
        // 切断
        public void Disconnect()
        {

            if (m_client != null)
            {
                // Both objects are closed before m_client is cleared, so a second call does
                // nothing. The stream is null while a Connect running on another task has made the
                // client but not yet taken its stream (the setup dialog closes the link it has just
                // begun to open).
                m_tcpStream?.Close();
                m_client.Close();
                m_connected = false;

                m_client = null;
            }
        }

        //--------------------------------------------------------------------------
        // 送信
        public void Send(byte[] data)
        {

            try
            {
                // On failure the link is closed but m_client is not cleared, so a later Disconnect
                // still closes it again and resets the state.
                m_tcpStream.Write(data, 0, data.Length);
                Console.WriteLine("Send:" + data);
            }
            catch (Exception e)
            {
                Console.WriteLine("Send: ERROR !!!" + e.Message);
                m_connected = false;
                m_tcpStream.Close();
                m_client.Close();
            }
        }

        //--------------------------------------------------------------------------
        // 受信
        public int Receive(byte[] data, int timeout)
        {
            // This per-call timeout also stays in effect for any later reads that do not set their
            // own.
            m_tcpStream.ReadTimeout = timeout;
            m_recive_err = false;

            int length = 0;

            try
            {
                // One Read returns whatever has arrived, up to data.Length bytes, so a reply can
                // be split across several calls. Only the byte count is returned.
                length += m_tcpStream.Read(data, 0, data.Length);

                if (length > 0)
                {
                    // 全角文字が含まれていた場合、文字化けが発生するので、ASCIIコードに変換します。  
                    string res = System.Text.Encoding.ASCII.GetString(data);  //setdata内のstring代入
                    char[] sp = { '\0' }; // 余分なNUL文字を削除する
                    res.Trim(sp);    //datastring内の余分なデータを削除.

                    m_recive_err = false;

                }
                else
                {
                    // A zero-byte read means the peer closed its side. It is flagged as an error,
                    // but the link is left open here.
                    length = 0;
                    m_recive_err = true;
                }
            }
            catch (IOException e) when (e.InnerException is SocketException se && (se.SocketErrorCode == SocketError.TimedOut || se.SocketErrorCode == SocketError.WouldBlock))
            {
                // A timeout leaves the connection open, so the caller can simply call Receive
                // again.
                Console.WriteLine("Receive: 受信タイムアウト");
                SysLog.WriteLog(SysLog.LOGLEVEL.DEBUGINFO, "Receive", "Time out!");
                length = 0;
                m_recive_err = true;
            }
            catch (Exception e)
            {
                // テレスコープとの接続が切断された場合は接続を閉じる
                Console.WriteLine("Receive: ERROR !!!" + e.Message);
                // Any other read failure is treated as a lost connection.
                m_connected = false;
                m_tcpStream.Close();
                m_client.Close();
                length = 0;
                m_recive_err = true;
            }

            return length;
        }
        //--------------------------------------------------------------------------
        // 16進数でログにして返す
        public string MakeTeleLog(Byte[] data, int size)
        {
            string log = "";
            for (int i = 0; i < size; ++i)
            {
                // Each byte becomes two uppercase hex digits with no separator, so {0x0A, 0xFF}
                // gives "0AFF". The size argument must not exceed data.Length.
                log += String.Format("{0,2:X2}", data[i]);
            }
            return log;
        }

    }
}
