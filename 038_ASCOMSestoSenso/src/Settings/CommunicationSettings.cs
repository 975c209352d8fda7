/*
 * Holds the serial connection parameters: port name, speed, parity, stop bits and timeout, typed
 * with the ASCOM.Utilities serial enums.
 */
using ASCOM.Utilities;

namespace ASCOM.SestoSenso.Settings
{
    class CommunicationSettings
    {
        public string PortName { get; set; }

        public SerialSpeed Speed { get; set; }

        public SerialParity Parity { get; set; }

        public SerialStopBits StopBits { get; set; }

        public int Timeout { get; set; }
    }
}
