/*
 * Implements the connection interface with no transport: it always reports connected and a
 * successful start, sends nothing, and returns an empty string.
 */
namespace ASCOM.GarriRia.Connection
{
    class SerialConnection : IConnection
    {
        public bool IsConnected()
        {
            return true;
        }
        public bool StartConnection()
        {
            return true;
        }
        public void StopConnection()
        {
        }
        /// <summary>
        /// An empty string, not null, is returned, so null-based failure checks never fire.
        /// </summary>
        public string SendCommand(string query)
        {
            return "";
        }
        public string SendCommand(string query, int timeout)
        {
            return "";
        }
        public void SendCommandWithoutReceiving(string query)
        {
        }
    }
}
