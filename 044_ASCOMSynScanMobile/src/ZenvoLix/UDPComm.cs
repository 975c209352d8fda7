using System;
using System.Net;
using System.Net.Sockets;

namespace ZenvoLix
{
    /// <summary>
    /// UDP to one host and port: each Write is one datagram, each Read takes one datagram from that peer only.
    /// </summary>
    public class UDPComm : IComm, IDisposable
    {
        readonly UdpClient Client;

        public UDPComm( string host, int port )
        {
            Client = new UdpClient();
            Client.Connect( host, port );
        }

        /// <summary>
        /// 0 waits for ever.
        /// </summary>
        public int ReadTimeoutMs
        {
            get { return Client.Client.ReceiveTimeout; }
            set { Client.Client.ReceiveTimeout = value; }
        }

        /// <summary>
        /// Drops datagrams still waiting, such as a late reply to an earlier request.
        /// </summary>
        public void PrepareForConversation()
        {
            var from = new IPEndPoint( IPAddress.Any, 0 );
            while (Client.Available > 0)
                Client.Receive( ref from );
        }

        public void Write( byte[] bytes )
            => Client.Send( bytes, bytes.Length );

        /// <summary>
        /// A timeout, or the peer's port refusing the datagram, gives null.
        /// </summary>
        public byte[] Read()
        {
            var from = new IPEndPoint( IPAddress.Any, 0 );
            try
            {
                return Client.Receive( ref from );
            }
            catch (SocketException)
            {
                return null;
            }
        }

        public void Dispose()
            => Client.Close();
    }
}
