using ASCOM.Utilities;

namespace ASCOM.LocalServer
{
    /// <summary>
    /// The resources that the window and every driver instance share: the one serial link to the mount, and the
    /// exchange of one JSON request for its reply on it.
    /// </summary>
    public static class SharedResources
    {
        private static readonly object lockObject = new object();

        /// <summary>The serial port to the mount; TelescopeHardware opens and closes it.</summary>
        public static Serial SharedSerial { get; } = new Serial();

        /// <summary>
        /// Sends one request and returns the mount's reply: the JSON object and the '#' that ends it. One exchange
        /// at a time, so a poll and a command never mix their replies. Throws when the port is closed or no
        /// reply comes within the serial timeout.
        /// </summary>
        public static string SendMessage(string message)
        {
            lock (lockObject)
            {
                SharedSerial.ClearBuffers();
                SharedSerial.Transmit(message);
                return SharedSerial.ReceiveTerminated("#");
            }
        }
    }
}
