/*
 * Listens for TCP connections on port 4400 on every IPv4 interface and prints whatever clients
 * send as ASCII text. Accepting and receiving run as asynchronous callbacks: each accept re-arms
 * the next accept and starts a receive on the new socket. All state is static and shared by every
 * instance and every client, including a single 1024-byte receive buffer.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Text;

namespace ASCOM.LORMELOR.APP.Classes
{
    class PHD
    {
        #region Variables
        private static Socket _Server;
        private static List<Socket> _Clients;
        private static byte[] _Buffer = new byte[1024];
        #endregion

        public PHD()
        { 
            StartServer();
        }
        private void StartServer()
        {
            try
            {
                _Server = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                // Bound to IPAddress.Any on port 4400, with a backlog of 5 pending connections.
                _Server.Bind(new IPEndPoint(IPAddress.Any, 4400));
                _Server.Listen(5);
                _Server.BeginAccept(AcceptCallback, null);
                _Clients = new List<Socket>();
            }
            catch(Exception e)
            {
                Console.WriteLine(e);
            }
        }
        
        #region Receiving
        private static void AcceptCallback(IAsyncResult AR)
        {
            Socket socket = _Server.EndAccept(AR);
            _Clients.Add(socket);
            // Every client receives into the same static buffer.
            socket.BeginReceive(_Buffer, 0, _Buffer.Length, SocketFlags.None, ReceiveCallback, socket);
            _Server.BeginAccept(AcceptCallback, null);
        }

        private static void ReceiveCallback(IAsyncResult AR)
        {
            Socket current = (Socket)AR.AsyncState;
            int received;
            try
            {
                received = current.EndReceive(AR);
            }
            catch (SocketException)
            {
                // The peer reset the connection.
                _Clients.Remove(current);
                current.Close();
                return;
            }
            // Zero bytes means the peer closed the connection in an orderly way, so the socket is
            // dropped.
            if (received == 0)
            {
                _Clients.Remove(current);
                current.Close();
                return;
            }
            // Copies only the bytes received, for example 12 of the 1024, before the buffer is
            // reused.
            byte[] text = new byte[received];
            Array.Copy(_Buffer, text, received);
            Console.WriteLine(Encoding.ASCII.GetString(text));
            // Re-arms the receive for this client so that later messages are also read.
            current.BeginReceive(_Buffer, 0, _Buffer.Length, SocketFlags.None, ReceiveCallback, current);
        }
        #endregion
    }
}
