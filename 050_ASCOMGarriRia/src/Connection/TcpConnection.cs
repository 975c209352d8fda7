/*
 * Sends ASCII text commands to the endpoint in the connection parameters over a TCP stream socket
 * and returns the reply as text. Each send method takes a shared mutex and opens the socket
 * through StartConnection if the connected flag is false. On any exception it logs the error and
 * clears the flag, so the next call reconnects. A caller gets null when the mutex wait times out
 * or the exchange fails. IsConnected reports only that flag, not the socket's live state.
 */
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Text;
using System;
using ASCOM.GarriRia.Telescope;

namespace ASCOM.GarriRia.Connection
{
    class TcpConnection : IConnection
    {
        private const int CONNECT_TIMEOUT = 500;
        private const int SEND_TIMEOUT = 200;
        private const int RECEIVE_TIMEOUT = 500;
        /// <summary>
        /// Serializes the send methods so only one request and reply uses the socket at a time.
        /// </summary>
        private Mutex _mutex;
        //接続先(ESP-WROOM-02)
        private IPEndPoint _endpoint;
        private IPEndPoint _localEndPoint;
        private Socket _socket;

        /// <summary>
        /// Set from whether the connect finished in time, and cleared by StopConnection or a failed
        /// exchange; send methods reconnect when it is false.
        /// </summary>
        private bool _isConnedted;

        public TcpConnection(ConnectionParam param)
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
            // Each call builds a fresh socket and replaces the previous reference.
            _socket = new Socket(_endpoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            _socket.SendTimeout = SEND_TIMEOUT;
            _socket.ReceiveTimeout = RECEIVE_TIMEOUT;
            var task = _socket.ConnectAsync(_endpoint);
            // Waits at most 500 ms for the connect; if it has not finished by then, false is
            // returned while the connect task keeps running.
            _isConnedted = task.Wait(RECEIVE_TIMEOUT);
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
            // Gives other callers up to 1000 ms (500 + 500) to finish before returning null.
            if (!_mutex.WaitOne(CONNECT_TIMEOUT + RECEIVE_TIMEOUT))
            {
                return null;
            }
            TelescopeHardware.LogMessage("DEBUG", "TCPConnection Send:" + query.Replace("\r\n", string.Empty));
            try
            {
                // The connection is opened on demand; a failed connect throws so the catch path
                // logs it and the caller gets null.
                if (!_isConnedted) if (!StartConnection()) throw new System.TimeoutException();
                byte[] sendBytes = System.Text.Encoding.ASCII.GetBytes(query);
                _socket.Send(sendBytes);
                // A single Receive call is decoded, so the reply holds at most 512 bytes of
                // whatever has arrived by then.
                byte[] recvBytes = new byte[512];
                var result = _socket.Receive(recvBytes);
                ret = System.Text.Encoding.ASCII.GetString(recvBytes, 0, result);
            }
            catch (Exception e)
            {
                TelescopeHardware.LogMessage("TCPConnection", e.ToString());
                // Clearing the flag makes the next send build a new socket.
                _isConnedted = false;
            }
            finally
            {
                // Releasing in finally keeps an exception from leaving the mutex held.
                _mutex.ReleaseMutex();
            }
            return ret;
        }
        public string SendCommand(string query, int timeout)
        {
            string ret = null;
            // The lock wait grows with the caller's timeout, so a timeout of 3000 gives 3500 ms.
            if (!_mutex.WaitOne(CONNECT_TIMEOUT + timeout))
            {
                return null;
            }
            TelescopeHardware.LogMessage("DEBUG", "TCPConnection Send:" + query.Replace("\r\n", string.Empty));
            try
            {
                if (!_isConnedted) if (!StartConnection()) throw new System.TimeoutException();
                // The custom timeout applies only to this exchange; finally restores the 500 ms
                // default for later calls.
                _socket.ReceiveTimeout = timeout;
                byte[] sendBytes = System.Text.Encoding.ASCII.GetBytes(query);
                _socket.Send(sendBytes);
                byte[] recvBytes = new byte[512];
                var result = _socket.Receive(recvBytes);
                ret = System.Text.Encoding.ASCII.GetString(recvBytes, 0, result);
            }
            catch (Exception e)
            {
                TelescopeHardware.LogMessage("TCPConnection", e.ToString());
                _isConnedted = false;
            }
            finally
            {
                _socket.ReceiveTimeout = RECEIVE_TIMEOUT;
                _mutex.ReleaseMutex();
            }
            return ret;
        }
        /// <summary>
        /// Uses the same locking and reconnect handling but reads no reply, so failures show up
        /// only in the log.
        /// </summary>
        public void SendCommandWithoutReceiving(string query)
        {
            if (!_mutex.WaitOne(CONNECT_TIMEOUT + RECEIVE_TIMEOUT))
            {
                return;
            }
            TelescopeHardware.LogMessage("DEBUG", "TCPConnection Send:" + query.Replace("\r\n", string.Empty));
            try
            {
                if (!_isConnedted) if (!StartConnection()) throw new System.TimeoutException();
                byte[] sendBytes = System.Text.Encoding.ASCII.GetBytes(query);
                _socket.Send(sendBytes);
            }
            catch (Exception e)
            {
                TelescopeHardware.LogMessage("TCPConnection", e.ToString());
                _isConnedted = false;
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }
    }
}
