// Stand-in for the LandaTec USB stepper focus controller (not the hardware), on the hidraw-like device file of the
// HidLibrary stand-in. Reports are 10 bytes, [report id 0, command, arguments...]: 0x66/0x68 [steps hi, lo, speed]
// move out/in and are answered once the move is done, [0, 0x00], or refused while temperature compensation is on,
// [0, 0x66]; 0x3A [1|0] switches compensation; 0x64 asks the temperature, answered [0, 0x64, t2, t3, t4, 0x22].
// Firmware 1 gives |t| in hundredths big-endian in t2 t3 and the sign in t4 (1 positive), firmware 2 a two's-
// complement count of sixteenths of a degree, low byte first. The motor runs 400 steps a second per speed unit.
//   socat pty,raw,echo=0,link=/tmp/hid/04d8_f976 EXEC:"mono bin/Devices.exe landatec <firmware 1|2> [temperature C]"
using System;
using System.Globalization;
using System.IO;
using System.Threading;

namespace Devices
{
    [Device("landatec")]
    static class LandaTec
    {
        const int ReportLength = 10;

        public static void Run(string[] args)
        {
            int firmware = args.Length > 0 ? int.Parse(args[0]) : 2;
            double temperature = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 18.25;
            bool tempComp = false;
            int position = 0;
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            var report = new byte[ReportLength];
            while (true)
            {
                for (int got = 0, n; got < ReportLength; got += n)
                    if ((n = input.Read(report, got, ReportLength - got)) <= 0) return;
                var reply = new byte[ReportLength];
                switch (report[1])
                {
                    case 0x66:
                    case 0x68:
                        if (tempComp) { reply[1] = 0x66; break; }
                        int steps = report[2] * 256 + report[3];
                        Thread.Sleep(steps * 1000 / (400 * Math.Max((int)report[4], 1)));
                        position += report[1] == 0x66 ? steps : -steps;
                        break;
                    case 0x3A:
                        tempComp = report[2] == 1;
                        reply = null;
                        break;
                    case 0x64:
                        reply[1] = 0x64;
                        reply[5] = 0x22;
                        int t = (int)Math.Round(temperature * (firmware == 1 ? 100 : 16));
                        if (firmware == 1) { reply[2] = (byte)(Math.Abs(t) >> 8); reply[3] = (byte)Math.Abs(t); reply[4] = (byte)(t >= 0 ? 1 : 0); }
                        else { reply[2] = (byte)t; reply[3] = (byte)(t >> 8); }
                        break;
                    default:
                        reply = null;
                        break;
                }
                Console.Error.WriteLine("<- " + BitConverter.ToString(report) + (reply == null ? "" : "  -> " + BitConverter.ToString(reply)) + "  position " + position + (tempComp ? ", compensating" : ""));
                if (reply == null) continue;
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }
    }
}
