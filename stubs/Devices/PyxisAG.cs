// Stand-in for the PyxisAG rotator (not the hardware): answers the six-character serial commands of 033's
// DeviceHardware, sent with no terminator, from a small state. Replies end "\n\r".
//   CWAKUP -> "!" (and wakes it)   CCLINK -> "!"   CGETPA -> the position, three digits   CSLEEP -> none (sleeps)
//   CPAnnn -> turns the short way to nnn degrees (000..359) one degree at a time, sending '+' or '-' for each
//             degree and 'F' when it is there.
// Asleep, it answers nothing but CWAKUP. Arguments: degrees per second (default 20), start position (default 0).
//   socat pty,raw,echo=0,link=/tmp/ttyPyxisAG EXEC:"mono bin/Devices.exe pyxisag 20 45"
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("pyxisag")]
    static class PyxisAG
    {
        static int position;
        static bool asleep;

        public static void Run(string[] args)
        {
            double speed = args.Length > 0 ? double.Parse(args[0], CultureInfo.InvariantCulture) : 20;
            position = args.Length > 1 ? int.Parse(args[1], CultureInfo.InvariantCulture) % 360 : 0;
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            Action<string> send = s => { byte[] b = Encoding.ASCII.GetBytes(s); output.Write(b, 0, b.Length); output.Flush(); };
            var command = new StringBuilder();
            int c;
            while ((c = input.ReadByte()) >= 0)
            {
                if (command.Length == 0 && c != 'C') continue;      // out of step: wait for the next command
                command.Append((char)c);
                if (command.Length < 6) continue;
                string cmd = command.ToString();
                command.Clear();
                Console.Error.WriteLine("<- " + cmd + (asleep && cmd != "CWAKUP" ? " (asleep)" : ""));
                if (cmd == "CWAKUP") { asleep = false; send("!\n\r"); }
                else if (asleep) { }
                else if (cmd == "CCLINK") send("!\n\r");
                else if (cmd == "CGETPA") send(position.ToString("D3") + "\n\r");
                else if (cmd == "CSLEEP") asleep = true;
                else if (cmd.StartsWith("CPA") && int.TryParse(cmd.Substring(3), NumberStyles.None, CultureInfo.InvariantCulture, out int target) && target < 360)
                {
                    int way = ((target - position) % 360 + 360) % 360;      // degrees the positive way
                    int step = way > 180 ? -1 : 1;
                    while (position != target)
                    {
                        Thread.Sleep((int)(1000 / speed));
                        position = (position + step + 360) % 360;
                        send(step > 0 ? "+" : "-");
                    }
                    send("F");
                    Console.Error.WriteLine("   at " + position);
                }
            }
        }
    }
}
