namespace ASCOM.GarriRia.Connection
{
    /// <summary>
    /// A link to the Wireless Unit: one text command out, its reply back (null when none came).
    /// </summary>
    interface IConnection
    {
        bool IsConnected();
        bool StartConnection();
        void StopConnection();
        string SendCommand(string query);
        string SendCommand(string query, int timeout);
    }

    /// <summary>
    /// The transports that a link can use.
    /// </summary>
    public enum ConnectionType
    {
        TCP,
        UDP,
        Serial
    }

    /// <summary>
    /// Where a link goes: its transport, the unit's address and port.
    /// </summary>
    public class ConnectionParam
    {
        public ConnectionType type;
        public string ipAddress;
        public int port;
    }
}
