// Stand-in for the PCFC / PCFC2 USB focus controller (not the hardware): a DC motor driven by PWM, on the
// hidraw-like device file of the HidLibrary stand-in. Reports are 8 bytes, [report id 0, command, value...]:
// 'F' PWM frequency code (1, 2, 3), 'S' speed 1-255, 'L' LED 0/1, 'O' / 'I' run out / in for a 32-bit count of
// steps (high byte first; a new run replaces the one going), 'H' stop; 'Q' is answered [0, 'Q', running 0/1,
// steps of the last run not yet run]. The motor runs 40 steps a second per speed unit; the log shows the shaft's
// count. The variant is the file name the driver looks for: vendor 1209, product 0001 (PCFC) or 0002 (PCFC2).
//   socat pty,raw,echo=0,link=/tmp/hid/1209_0001 EXEC:"mono bin/Devices.exe pcfc"
using System;
using System.Diagnostics;
using System.IO;

namespace Devices
{
    [Device("pcfc")]
    static class Pcfc
    {
        const int ReportLength = 8;

        public static void Run(string[] args)
        {
            int pwm = 3, speed = 255, direction = 0;
            bool led = false, running = false;
            long shaft = 0, remaining = 0;
            var clock = Stopwatch.StartNew();
            double last = 0;
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            var report = new byte[ReportLength];
            while (true)
            {
                for (int got = 0, n; got < ReportLength; got += n)
                    if ((n = input.Read(report, got, ReportLength - got)) <= 0) return;
                // the run since the last report
                double now = clock.Elapsed.TotalSeconds;
                if (running)
                {
                    long done = Math.Min(remaining, (long)((now - last) * 40 * speed));
                    last += done / (40.0 * speed);
                    remaining -= done;
                    shaft += direction * done;
                    running = remaining > 0;
                }
                byte[] reply = null;
                long value = ((long)report[2] << 24) | ((long)report[3] << 16) | ((long)report[4] << 8) | report[5];
                switch ((char)report[1])
                {
                    case 'F': pwm = report[2]; break;
                    case 'S': speed = Math.Max((int)report[2], 1); break;
                    case 'L': led = report[2] == 1; break;
                    case 'O':
                    case 'I':
                        direction = report[1] == 'O' ? 1 : -1;
                        remaining = value;
                        running = value > 0;
                        last = now;
                        break;
                    case 'H': running = false; break;
                    case 'Q':
                        reply = new byte[ReportLength];
                        reply[1] = (byte)'Q';
                        reply[2] = (byte)(running ? 1 : 0);
                        reply[3] = (byte)(remaining >> 24);
                        reply[4] = (byte)(remaining >> 16);
                        reply[5] = (byte)(remaining >> 8);
                        reply[6] = (byte)remaining;
                        break;
                }
                Console.Error.WriteLine("<- " + BitConverter.ToString(report) + (reply == null ? "" : "  -> " + BitConverter.ToString(reply))
                    + "  shaft " + shaft + " remaining " + remaining + " speed " + speed + " pwm " + pwm + " led " + (led ? 1 : 0));
                if (reply == null) continue;
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }
    }
}
