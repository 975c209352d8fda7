using System.Collections.Generic;
using System.IO.Ports;

namespace ASCOM.ArcoEsatto
{
    /// <summary>
    /// A serial port that the setup window lists: Name is what the port opens by and is saved in the settings.
    /// </summary>
    public class COMPortInfo
    {
        public string Name { get; set; }
        public string Description { get; set; }

        /// <summary>
        /// The ports of this machine, in the order the system reports them.
        /// </summary>
        public static List<COMPortInfo> GetCOMPortsInfo()
        {
            List<COMPortInfo> ports = new List<COMPortInfo>();
            foreach (string name in SerialPort.GetPortNames())
            {
                ports.Add(new COMPortInfo { Name = name, Description = "Serial port" });
            }
            return ports;
        }
    }
}
