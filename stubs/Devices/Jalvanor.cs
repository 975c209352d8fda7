// Stand-in for the power box behind the ASCOM.jalvanor switch driver (not the hardware, nor the local service
// that the driver talks to): a UDP service on 127.0.0.1:45000 that answers each request datagram with one reply
// datagram from a small state: 12 V outputs, dew heater levels (0-255), USB hub or ports, auto-dew, sensors.
// The argument is the model that the driver tells apart: 0 (two outputs, dew A/B), 1 (four outputs, dew A/B,
// USB hub) or 3 (four outputs, dew A/B/C, six USB ports); then the sensor readings: volts, °C and % humidity
// (default 12.2, 8.5 and 72).
//   "P#" -> the model's name; "PA" -> ':'-separated status, each value at the field that the driver reads
//   (fields it does not read are "0"); "Pn:v", "PD:v", "PU:v", "Un:v" set a value and are echoed back;
//   a command the model lacks, or a value out of range, gets "ERR".
// The current follows the outputs and dew levels that are on; the dew point follows temperature and humidity.
//   mono bin/Devices.exe jalvanor 3 12.2 8.5 72
using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Devices
{
    [Device("jalvanor")]
    static class Jalvanor
    {
        const double AmpsPerOutput = 1.2, AmpsPerDew = 1.5;
        static double voltage, temperature;
        static int model, humidity;
        static readonly bool[] outputs = new bool[4], usb = { true, true, true, true, true, true };
        static readonly int[] dew = new int[3];
        static bool hub = true, autodew;

        public static void Run(string[] args)
        {
            model = args.Length > 0 ? int.Parse(args[0]) : 1;
            if (model != 0 && model != 1 && model != 3) throw new ArgumentException("model: 0, 1 or 3");
            voltage = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 12.2;
            temperature = args.Length > 2 ? double.Parse(args[2], CultureInfo.InvariantCulture) : 8.5;
            humidity = args.Length > 3 ? int.Parse(args[3], CultureInfo.InvariantCulture) : 72;
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 45000)))
                while (true)
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    string command = Encoding.ASCII.GetString(udp.Receive(ref from));
                    string reply = Answer(command);
                    Console.Error.WriteLine("<- " + command + "  -> " + reply);
                    byte[] bytes = Encoding.ASCII.GetBytes(reply);
                    udp.Send(bytes, bytes.Length, from);
                }
        }

        static string Answer(string command)
        {
            if (command == "P#") return model == 0 ? "PPB_OK" : model == 1 ? "UPB_OK" : "UPB2_OK";
            if (command == "PA") return Status();
            string[] p = command.Split(':');
            if (p.Length != 2 || p[0].Length != 2 || !int.TryParse(p[1], NumberStyles.None, CultureInfo.InvariantCulture, out int v))
                return "ERR";
            int outs = model == 0 ? 2 : 4, dews = model == 3 ? 3 : 2, n = char.IsDigit(p[0][1]) ? p[0][1] - '0' : 0;
            bool flag = v <= 1;
            if (p[0][0] == 'P' && n >= 1 && n <= outs && flag) outputs[n - 1] = v == 1;
            else if (p[0][0] == 'P' && n > outs && n <= outs + dews && v <= 255) dew[n - outs - 1] = v;
            else if (p[0] == "PD" && flag) autodew = v == 1;
            else if (p[0] == "PU" && model == 1 && flag) hub = v == 1;
            else if (p[0][0] == 'U' && model == 3 && n >= 1 && n <= 6 && flag) usb[n - 1] = v == 1;
            else return "ERR";
            return command;
        }

        static string Status()
        {
            string[] f = Enumerable.Repeat("0", model == 0 ? 12 : model == 1 ? 20 : 22).ToArray();
            double amps = outputs.Count(o => o) * AmpsPerOutput + dew.Sum() / 255.0 * AmpsPerDew;
            // Magnus formula for the dew point
            double g = Math.Log(humidity / 100.0) + 17.62 * temperature / (243.12 + temperature);
            string[] climate = { S(temperature), S(humidity), S(Math.Round(243.12 * g / (17.62 - g), 1)) };
            f[0] = model == 0 ? "PPB" : model == 1 ? "UPB" : "UPB2";
            f[2] = S(voltage);
            if (model == 0)
            {
                f[3] = S(Math.Round(amps * 65));   // the raw reading: 65 a 1 A
                climate.CopyTo(f, 4);
                f[7] = Bits(outputs[0]);
                f[8] = Bits(outputs[1]);
                f[9] = S(dew[0]);
                f[10] = S(dew[1]);
                f[11] = Bits(autodew);
                return string.Join(":", f);
            }
            f[3] = S(Math.Round(amps, 2));
            f[4] = S(Math.Round(voltage * amps));
            climate.CopyTo(f, 5);
            f[8] = Bits(outputs);
            // Model 1: set while the hub is off (the driver keeps the hub's state the other way round).
            f[9] = model == 1 ? Bits(!hub) : Bits(usb);
            f[10] = S(dew[0]);
            f[11] = S(dew[1]);
            if (model == 3) f[12] = S(dew[2]);
            f[model == 1 ? 19 : 21] = Bits(autodew);
            return string.Join(":", f);
        }

        static string S(double value) => value.ToString(CultureInfo.InvariantCulture);
        static string Bits(params bool[] on) => string.Concat(on.Select(b => b ? "1" : "0"));
    }
}
