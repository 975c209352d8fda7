/*
 * Supplies the COM port names currently reported by the ASCOM Serial helper, plus a fixed list of
 * selectable baud rates.
 */
using ASCOM.Utilities;

namespace ASCOM.SestoSenso.Settings
{
    class DataProvider : IDataProvider
    {
        /// <summary>
        /// A static array returned by reference, so changing an element changes the list for every
        /// caller.
        /// </summary>
        private static int[] comSpeeds = new int[] { 300, 1200, 2400, 4800, 9600, 19200, 38400, 57600 };

        public string[] AvailableComPorts
        {
            get
            {
                // A new Serial instance is created and disposed on every read, so each access
                // queries the ports again.
                using (var serial = new Serial())
                {
                    return serial.AvailableCOMPorts;
                }
            }
        }

        public int[] AvailableComSpeeds => comSpeeds;
    }
}
