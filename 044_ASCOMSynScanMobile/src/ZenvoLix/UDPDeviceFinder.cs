using System;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;

namespace ZenvoLix
{
    /// <summary>
    /// Finds devices on a UDP port: sends the query to an address (a broadcast address reaches every device on
    /// the network) and takes the replies that come within listenMs. A device's id is its IP address as text.
    /// </summary>
    public class UDPDeviceFinder : IDeviceFinder<string>
    {
        readonly IPEndPoint Target;
        readonly int ListenMs;

        public UDPDeviceFinder( string address, int port, int listenMs )
        {
            Target = new IPEndPoint( IPAddress.Parse( address ), port );
            ListenMs = listenMs;
        }

        public void Find( byte[] query, Action<string, byte[]> onResponse )
        {
            using (var client = new UdpClient() { EnableBroadcast = true })
            {
                client.Send( query, query.Length, Target );
                var stopwatch = Stopwatch.StartNew();
                for (int left = ListenMs; left > 0; left = ListenMs - (int)stopwatch.ElapsedMilliseconds)
                {
                    client.Client.ReceiveTimeout = left;
                    var from = new IPEndPoint( IPAddress.Any, 0 );
                    byte[] response;
                    try
                    {
                        response = client.Receive( ref from );
                    }
                    catch (SocketException)
                    {
                        break;
                    }
                    onResponse( from.Address.ToString(), response );
                }
            }
        }
    }
}
