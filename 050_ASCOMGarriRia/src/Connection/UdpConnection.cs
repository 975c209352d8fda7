/*
 * Sends ASCII commands as UDP datagrams to the endpoint in the connection parameters and returns
 * the reply datagram as text. A shared mutex serializes the sends, and each one sleeps 5 ms before
 * releasing it, which spaces out consecutive requests. Unlike the TCP variant, a send never
 * reconnects because of the flag. Instead, a count of consecutive failures rebuilds the socket
 * through StartConnection after three failed exchanges, and any reply resets the count.
 * StartConnection must run before the first send, because the send methods use the socket
 * directly.
 */
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Text;
using System;
using ASCOM.GarriRia.Telescope;

namespace ASCOM.GarriRia.Connection
{
    class UdpConnection : IConnection
    {
        private const int CONNECT_TIMEOUT = 500;
        private const int SEND_TIMEOUT = 200;
        private const int RECEIVE_TIMEOUT = 500;
        private Mutex _mutex;
        //接続先(ESP-WROOM-02)
        private IPEndPoint _endpoint;
        private Socket _socket;
        private bool _isConnedted;
        /// <summary>
        /// Counts consecutive failed exchanges; StartConnection and any call that receives a reply
        /// reset it to zero.
        /// </summary>
        private int _errorCount;

        public UdpConnection(ConnectionParam param)
        {
            _mutex = new Mutex();
            _endpoint = new IPEndPoint(IPAddress.Parse(param.ipAddress), param.port);
        }

        public bool IsConnected()
        {
            return _isConnedted;
        }
        public bool StartConnection()
        {
            _socket = new Socket(_endpoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
            _socket.SendTimeout = SEND_TIMEOUT;
            _socket.ReceiveTimeout = RECEIVE_TIMEOUT;
            // For UDP, connecting only fixes the default remote address for Send and Receive, so a
            // successful connect does not show that the device answers.
            var task = _socket.ConnectAsync(_endpoint);
            _isConnedted = task.Wait(RECEIVE_TIMEOUT);
            _errorCount = 0;
            TelescopeHardware.LogMessage("UdpConnection", "Connected");
            return _isConnedted;
        }
        public void StopConnection()
        {
            _isConnedted = false;
            _socket.Close();
        }

        public string SendCommand(string query)
        {
            string ret = null;
            if (!_mutex.WaitOne(CONNECT_TIMEOUT + RECEIVE_TIMEOUT))
            {
                return null;
            }
            TelescopeHardware.LogMessage("DEBUG", "UDPConnection Send:" + query.Replace("\r\n", string.Empty));
            try
            {
                byte[] sendBytes = System.Text.Encoding.ASCII.GetBytes(query);
                _socket.Send(sendBytes);
                // Receive returns one whole datagram per call.
                byte[] recvBytes = new byte[1024];
                var result = _socket.Receive(recvBytes);
                ret = System.Text.Encoding.ASCII.GetString(recvBytes, 0, result);
            }
            catch (Exception e)
            {
                _errorCount++;
                TelescopeHardware.LogMessage("UdpConnection", e.ToString());
                // A rebuild comes on the third consecutive failure, for example three timeouts in
                // a row; StartConnection resets the count, so the next rebuild needs three more
                // failures.
                if (_errorCount >= 3)
                {
                    StartConnection();
                }
            }
            finally
            {
                // The pause happens while the mutex is still held, so back-to-back commands from
                // any thread are at least 5 ms apart.
                Thread.Sleep(5);
                _mutex.ReleaseMutex();
            }
            // Any reply, even an empty datagram, gives a non-null string and so counts as a
            // success.
            if (ret != null) _errorCount = 0;
            return ret;
        }
        public string SendCommand(string query, int timeout)
        {
            string ret = null;
            // The lock wait grows with the caller's timeout, so a timeout of 2000 gives 2500 ms.
            if (!_mutex.WaitOne(CONNECT_TIMEOUT + timeout))
            {
                return null;
            }
            // The timeout is set only after the mutex is taken, so it cannot change another
            // caller's receive; finally puts the 500 ms default back.
            _socket.ReceiveTimeout = timeout;
            TelescopeHardware.LogMessage("DEBUG", "UDPConnection Send:" + query.Replace("\r\n", string.Empty));
            try
            {
                byte[] sendBytes = System.Text.Encoding.ASCII.GetBytes(query);
                _socket.Send(sendBytes);
                byte[] recvBytes = new byte[1024];
                var result = _socket.Receive(recvBytes);
                ret = System.Text.Encoding.ASCII.GetString(recvBytes, 0, result);
            }
            catch (Exception e)
            {
                _errorCount++;
                TelescopeHardware.LogMessage("UDPConnection", e.ToString());
                if (_errorCount >= 3)
                {
                    StartConnection();
                }
            }
            finally
            {
                _socket.ReceiveTimeout = RECEIVE_TIMEOUT;
                Thread.Sleep(5);
                _mutex.ReleaseMutex();
            }
            if (ret != null) _errorCount = 0;
            return ret;
        }
        /// <summary>
        /// Send failures are logged but not counted, so this method never triggers a socket
        /// rebuild.
        /// </summary>
        public void SendCommandWithoutReceiving(string query)
        {
            if (!_mutex.WaitOne(CONNECT_TIMEOUT + RECEIVE_TIMEOUT))
            {
                return;
            }
            TelescopeHardware.LogMessage("DEBUG", "UDPConnection Send:" + query.Replace("\r\n", string.Empty));
            try
            {
                byte[] sendBytes = System.Text.Encoding.ASCII.GetBytes(query);
                _socket.Send(sendBytes);
            }
            catch (Exception e)
            {
                TelescopeHardware.LogMessage("UDPConnection", e.ToString());
            }
            finally
            {
                Thread.Sleep(5);
                _mutex.ReleaseMutex();
            }
        }
    }
}
