// Stand-in for the PerfectStar USB HID focus controller (not the hardware), on a hidraw-like device file as the hid.c
// stand-in opens it. Reports are 65 bytes, [report id 0, command, b1, b2, ...], each answered [0, command, p0, p1, ...]:
// 0x28 [bits 16-19] and 0x20 [bits 0-7, 8-15] load a number that 0x10 [3] goes to, 0x10 [4] makes the position and
// 0x10 [5] the maximum; 0x10 [0xFF] halts; 0x11 the motor state (3 while going, else 0); 0x29 and 0x21 the position, as
// loaded; 0x41 the temperature (8.8 fixed point, low byte first; high byte 0x80: no sensor); 0x51 the firmware (minor,
// major); 0x38 [0|nonzero] and 0x39 temperature compensation; 0x73 the lock byte (0xA5 locked); 0x70 [0xA5] stores the
// position; the settings 0x30 step period, 0x32 backlash [steps, 1 if negative], 0x34 hysteresis (tenths), 0x36
// coefficient (8.8), 0x3A motor off when idle, 0x60 polarity are kept. The motor takes a step every step period x 10 us.
//   socat pty,raw,echo=0,link=/tmp/hid/04d8_f812 EXEC:"mono bin/Devices.exe perfectstar [temp=C|none] [fw=2.6] [pos=N] [locked]"
using System;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Devices
{
    [Device("perfectstar")]
    static class PerfectStar
    {
        const int ReportLength = 65;
        static int position, from, target, loaded, max = 0xFFFFF, stepPeriod = 40, backlash, stored = -1;
        static bool going, tempComp, motorOff, polarity;
        static double coefficient, hysteresis;
        static DateTime start;

        /// <summary>Where the motor is now; once it reaches its target it stops.</summary>
        static int Now()
        {
            if (!going) return position;
            long steps = (long)((DateTime.UtcNow - start).TotalMilliseconds * 100 / Math.Max(stepPeriod, 1));
            if (steps >= Math.Abs(target - from)) { going = false; position = target; }
            else position = from + Math.Sign(target - from) * (int)steps;
            return position;
        }

        public static void Run(string[] args)
        {
            string Arg(string key) => args.Where(a => a.StartsWith(key + "=")).Select(a => a.Substring(key.Length + 1)).FirstOrDefault();
            string temp = Arg("temp") ?? "18.5";
            string[] fw = (Arg("fw") ?? "2.6").Split('.');
            position = int.Parse(Arg("pos") ?? "25000");
            byte locked = (byte)(args.Contains("locked") ? 0xA5 : 0);
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            var report = new byte[ReportLength];
            while (true)
            {
                for (int got = 0, n; got < ReportLength; got += n)
                    if ((n = input.Read(report, got, ReportLength - got)) <= 0) return;
                byte b1 = report[2], b2 = report[3];
                var reply = new byte[ReportLength];
                reply[1] = report[1];
                switch (report[1])
                {
                    case 0x10:
                        Now();
                        if (b1 == 3) { from = position; target = Math.Min(Math.Max(loaded, 0), max); start = DateTime.UtcNow; going = target != from; }
                        else if (b1 == 4) { going = false; position = loaded; }
                        else if (b1 == 5) max = loaded;
                        else if (b1 == 0xFF) going = false;
                        break;
                    case 0x11: Now(); reply[2] = (byte)(going ? 3 : 0); break;
                    case 0x20: loaded = (loaded & 0xF0000) | b2 << 8 | b1; break;
                    case 0x21: reply[2] = (byte)Now(); reply[3] = (byte)(position >> 8); break;
                    case 0x28: loaded = (loaded & 0xFFFF) | (b1 & 0x0F) << 16; break;
                    case 0x29: reply[2] = (byte)(Now() >> 16 & 0x0F); break;
                    case 0x30: stepPeriod = b1; break;
                    case 0x32: backlash = b2 == 1 ? -b1 : b1; break;
                    case 0x34: hysteresis = b1 / 10.0; break;
                    case 0x36: coefficient = (short)(b2 << 8 | b1) / 256.0; break;
                    case 0x38: tempComp = b1 != 0; break;
                    case 0x39: reply[2] = (byte)(tempComp ? 1 : 0); break;
                    case 0x3A: motorOff = b1 != 0; break;
                    case 0x41:
                        if (temp == "none") reply[3] = 0x80;
                        else
                        {
                            short t = (short)Math.Round(double.Parse(temp, CultureInfo.InvariantCulture) * 256);
                            reply[2] = (byte)t;
                            reply[3] = (byte)(t >> 8);
                        }
                        break;
                    case 0x51: reply[2] = byte.Parse(fw[1]); reply[3] = byte.Parse(fw[0]); break;
                    case 0x60: polarity = b1 != 0; break;
                    case 0x70: if (b1 == 0xA5) stored = Now(); break;
                    case 0x73: reply[2] = locked; break;
                }
                Console.Error.WriteLine(string.Format(CultureInfo.InvariantCulture,
                    "<- {0}  -> {1}  position {2}{3}, max {4}, period {5}, backlash {6}, coefficient {7}, hysteresis {8}, polarity {9}, motor off {10}, compensation {11}, stored {12}",
                    BitConverter.ToString(report, 1, 3), BitConverter.ToString(reply, 1, 3), position, going ? " going to " + target : "",
                    max, stepPeriod, backlash, coefficient, hysteresis, polarity, motorOff, tempComp, stored));
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }
    }
}
