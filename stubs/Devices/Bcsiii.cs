// Stand-in for the BCSIII cloud sensor (not the hardware): answers the text lines of the ASCOM.SolsaVex.BCSIIISerial
// driver's MeasurementManager ("ID", "POLL", "THR", "SET ...", "ENG", each ended by "\n") from a small state: the
// weather it measures (given at start, drifting a little with time), and the thresholds and close-roof flags last
// set. A line it does not know gets "ERR unknown command".
//   socat pty,raw,echo=0,link=/dev/ttyUSB14 EXEC:"mono bin/Devices.exe bcsiii [serial number] [name=value...]"
// where a name is one of the readings: clouds, wind, light, rain, humidity, pressure, voltage (e.g. rain=8).
using System;
using System.Globalization;
using System.Linq;

namespace Devices
{
    [Device("bcsiii")]
    static class Bcsiii
    {
        static readonly DateTime started = DateTime.Now;
        // sky minus ground °C, wind km/h, light %, rain drops/min, humidity %, pressure hPa, supply V
        static readonly string[] names = { "clouds", "wind", "light", "rain", "humidity", "pressure", "voltage" };
        static readonly double[] weather = { -30, 12.4, 0.8, 0, 71.5, 1012.3, 12.6 };
        static double[] limits = { -25, -15, 20, 40, 10, 60, 5, 3, 20, 90, 950, 1050, 11.5, 14.5 };
        static string flags = "1,1,0,1,0,0,0,1,0,0,1,0";

        static string F(double v) => v.ToString("0.0#", CultureInfo.InvariantCulture);

        public static void Run(string[] args)
        {
            string serial = args.Length > 0 && !args[0].Contains("=") ? args[0] : "BCS3-0417";
            foreach (string[] set in args.Where(a => a.Contains("=")).Select(a => a.Split('=')))
                weather[Array.IndexOf(names, set[0])] = double.Parse(set[1], CultureInfo.InvariantCulture);
            Text.Serve('\n', line =>
            {
                string command = line.TrimEnd('\r', '\n');
                double t = (DateTime.Now - started).TotalSeconds;
                if (command == "ID") return "ID " + serial + "\n";
                if (command == "POLL")
                {
                    double[] drift = { Math.Sin(t / 60) / 2, Math.Cos(t / 30) / 2, 0, 0, Math.Sin(t / 90) / 2, 0, 0 };
                    return "DATA " + string.Join(",", weather.Select((w, i) => F(w + drift[i]))) + "\n";
                }
                if (command == "THR") return "THR " + string.Join(",", limits.Select(F)) + ";" + flags + "\n";
                if (command == "ENG") return "ENG fw 3.2, heater " + (40 + (int)(t % 20)) + "%, uptime " + (int)t + " s\n";
                if (command.StartsWith("SET "))
                {
                    string[] parts = command.Substring(4).Split(';');
                    string[] values = parts[0].Split(',');
                    bool numbers = values.Length == limits.Length && values.All(v => double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out _));
                    if (parts.Length != 2 || !numbers || parts[1].Split(',').Length != 12 || parts[1].Split(',').Any(f => f != "0" && f != "1"))
                        return "ERR bad thresholds\n";
                    limits = values.Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                    flags = parts[1];
                    return "OK\n";
                }
                return "ERR unknown command\n";
            });
        }
    }
}
