using System;
using System.Globalization;
using System.IO.Ports;
using System.Linq;

namespace ASCOM.SolsaVex.BCSIIISerial
{
    /// <summary>
    /// The link to the BCSIII sensor on its serial port (9600 baud, 8N1), one instance shared by the driver and its
    /// setup dialog. Each command and each reply is one text line ended by "\n":
    ///   ID   -> "ID serial-number"
    ///   POLL -> "DATA clouds,wind,light,rain,humidity,pressure,voltage" (the current readings: °C, km/h, %, drops/min, %,
    ///           hPa, V)
    ///   THR  -> "THR t1,...,t14;f1,...,f12" (the thresholds, then the close-roof flags 0 or 1, in the order below)
    ///   SET t1,...,t14;f1,...,f12 -> "OK", or "ERR reason"
    ///   ENG  -> "ENG text" (engineering status)
    /// </summary>
    public class MeasurementManager
    {
        private static MeasurementManager instance;
        private SerialPort port;
        private readonly double[] limits = new double[14];
        private readonly bool[] roof = new bool[12];
        // clouds, wind, light, rain, humidity, pressure, voltage from the last poll; null when it failed
        private double[] readings;
        private bool thresholdsRead;

        public static MeasurementManager getInstance() => instance ?? (instance = new MeasurementManager());

        public string comPort = "";
        public string lastError;
        public string serialNum;
        public bool IsConnected => port != null && port.IsOpen;
        /// <summary>True once the sensor has given its readings and thresholds since the link was opened.</summary>
        public bool IsInitialized => readings != null && thresholdsRead;

        public double clearCloudy { get => limits[0]; set => limits[0] = value; }
        public double cloudyVeryCloudy { get => limits[1]; set => limits[1] = value; }
        public double calmWindy { get => limits[2]; set => limits[2] = value; }
        public double windyVeryWindy { get => limits[3]; set => limits[3] = value; }
        public double darkLight { get => limits[4]; set => limits[4] = value; }
        public double lightVeryLight { get => limits[5]; set => limits[5] = value; }
        public double rainDpmThreshold { get => limits[6]; set => limits[6] = value; }
        public double rainSensitivity { get => limits[7]; set => limits[7] = value; }
        public double humidityLow { get => limits[8]; set => limits[8] = value; }
        public double humidityHigh { get => limits[9]; set => limits[9] = value; }
        public double pressureLow { get => limits[10]; set => limits[10] = value; }
        public double pressureHigh { get => limits[11]; set => limits[11] = value; }
        public double voltageLow { get => limits[12]; set => limits[12] = value; }
        public double voltageHigh { get => limits[13]; set => limits[13] = value; }

        public bool clearCloudyRoof { get => roof[0]; set => roof[0] = value; }
        public bool cloudyVeryCloudyRoof { get => roof[1]; set => roof[1] = value; }
        public bool calmWindyRoof { get => roof[2]; set => roof[2] = value; }
        public bool windyVeryWindyRoof { get => roof[3]; set => roof[3] = value; }
        public bool darkLightRoof { get => roof[4]; set => roof[4] = value; }
        public bool lightVeryLightRoof { get => roof[5]; set => roof[5] = value; }
        public bool humidityLowRoof { get => roof[6]; set => roof[6] = value; }
        public bool humidityHighRoof { get => roof[7]; set => roof[7] = value; }
        public bool pressureLowRoof { get => roof[8]; set => roof[8] = value; }
        public bool pressureHighRoof { get => roof[9]; set => roof[9] = value; }
        public bool voltageLowRoof { get => roof[10]; set => roof[10] = value; }
        public bool voltageHighRoof { get => roof[11]; set => roof[11] = value; }

        /// <summary>Opens comPort and reads the sensor's serial number; on failure the port is closed again and lastError says why.</summary>
        public void connect()
        {
            lastError = null;
            try
            {
                port = new SerialPort(comPort, 9600, Parity.None, 8, StopBits.One) { NewLine = "\n", ReadTimeout = 2000, WriteTimeout = 2000 };
                port.Open();
                string reply = Ask("ID");
                if (!reply.StartsWith("ID ")) throw new Exception("no BCSIII answers on " + comPort);
                serialNum = reply.Substring(3);
            }
            catch (Exception e)
            {
                lastError = e.Message;
                disconnect();
            }
        }

        public void disconnect()
        {
            port?.Close();
            port = null;
            readings = null;
            thresholdsRead = false;
        }

        /// <summary>Reads the current readings; on failure none are kept and lastError says why.</summary>
        public void poll()
        {
            string reply = Request("POLL", "DATA ");
            readings = null;
            if (reply == null) return;
            try
            {
                double[] values = reply.Split(',').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                if (values.Length != 7) throw new FormatException();
                readings = values;
            }
            catch (FormatException)
            {
                lastError = "Unexpected readings: " + reply;
            }
        }

        /// <summary>
        /// False when the last readings cross a threshold whose close-roof flag is set (rain always closes the roof),
        /// and while readings or thresholds are missing.
        /// </summary>
        public bool IsSafe
        {
            get
            {
                if (!IsInitialized) return false;
                double clouds = readings[0], wind = readings[1], light = readings[2], rain = readings[3], humidity = readings[4], pressure = readings[5], voltage = readings[6];
                return !(clearCloudyRoof && clouds > clearCloudy || cloudyVeryCloudyRoof && clouds > cloudyVeryCloudy
                    || calmWindyRoof && wind > calmWindy || windyVeryWindyRoof && wind > windyVeryWindy
                    || darkLightRoof && light > darkLight || lightVeryLightRoof && light > lightVeryLight
                    || rain > rainDpmThreshold
                    || humidityLowRoof && humidity < humidityLow || humidityHighRoof && humidity > humidityHigh
                    || pressureLowRoof && pressure < pressureLow || pressureHighRoof && pressure > pressureHigh
                    || voltageLowRoof && voltage < voltageLow || voltageHighRoof && voltage > voltageHigh);
            }
        }

        public bool PollThresholds()
        {
            string reply = Request("THR", "THR ");
            if (reply == null) return false;
            try
            {
                string[] parts = reply.Split(';');
                double[] values = parts[0].Split(',').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                string[] flags = parts[1].Split(',');
                if (values.Length != limits.Length || flags.Length != roof.Length) throw new FormatException();
                values.CopyTo(limits, 0);
                for (int i = 0; i < roof.Length; i++) roof[i] = flags[i] == "1";
                return thresholdsRead = true;
            }
            catch (Exception)
            {
                lastError = "Unexpected thresholds: " + reply;
                return false;
            }
        }

        public bool SaveThresholds()
        {
            string command = "SET " + string.Join(",", limits.Select(v => v.ToString(CultureInfo.InvariantCulture))) + ";" + string.Join(",", roof.Select(f => f ? "1" : "0"));
            string reply = Request(command, "");
            if (reply == null) return false;
            if (reply == "OK") return true;
            lastError = reply;
            return false;
        }

        /// <summary>The sensor's engineering status, or what went wrong.</summary>
        public string pollEng() => Request("ENG", "ENG ") ?? lastError;

        // Sends a command and gives back its reply without the expected prefix; null, with lastError set, when the
        // link is closed, the sensor is silent or the reply lacks the prefix.
        private string Request(string command, string prefix)
        {
            if (!IsConnected)
            {
                lastError = "Not connected";
                return null;
            }
            try
            {
                string reply = Ask(command);
                if (reply.StartsWith(prefix)) return reply.Substring(prefix.Length);
                lastError = "Unexpected reply: " + reply;
            }
            catch (Exception e)
            {
                lastError = e.Message;
            }
            return null;
        }

        private string Ask(string command)
        {
            port.DiscardInBuffer();
            port.WriteLine(command);
            return port.ReadLine().TrimEnd('\r');
        }
    }
}
