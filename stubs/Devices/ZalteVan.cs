// Stand-in for the motorised flat-panel covers of the ASCOM.ZalteVan driver (not the hardware): the V3 models
// ("WelriDexV3", "WelriDexV3Pro") and the V4 ("ZalteVan"). A command is a decimal number ended by 'A' or a line end:
// "1500001" identifies, "1001" opens the cover, "1000" closes it, 1-255 lights the panel at that brightness, "9999"
// puts it out; "10000" (sent to a V3 whose positions are not set) is taken without an answer. The cover turns at 40
// degrees a second between its closed and open positions (V3: 0 and 110).
// V3: the probe is answered "<model>A<firmware>A<status>A" (status 0 closed, 1 open, 255 positions not set); a cover
// command is answered once the cover has arrived, "<status>A", or at once "ErrorA" while the positions are not set.
// V4: its status line "ZalteVanA<firmware>A<close>A<open>A<position>A<voltage>A" answers the probe and is also sent
// unasked every 500 ms; cover commands get no answer.
// Usage: zaltevan <model> [firmware] [status] (V3) or zaltevan ZalteVan [firmware] [close] [open] [volts] (V4)
//   socat pty,raw,echo=0,link=/dev/ttyUSB0 EXEC:"mono bin/Devices.exe zaltevan ZalteVan 20240315 0 110 12.4"
// (stubs/Devices/ZalteVan.sh runs a command where this port is the only one.)
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;

namespace Devices
{
    [Device("zaltevan")]
    static class ZalteVan
    {
        const double DegreesPerSecond = 40;
        static string model, firmware;
        static double close, open = 110, voltage, from, target;
        static int status, brightness;
        static DateTime started;
        static bool moving;

        public static void Run(string[] args)
        {
            model = args.Length > 0 ? args[0] : "ZalteVan";
            bool v4 = model == "ZalteVan";
            firmware = args.Length > 1 ? args[1] : v4 ? "20240315" : "20221020";
            if (v4)
            {
                close = args.Length > 2 ? double.Parse(args[2], CultureInfo.InvariantCulture) : 0;
                open = args.Length > 3 ? double.Parse(args[3], CultureInfo.InvariantCulture) : 110;
                voltage = args.Length > 4 ? double.Parse(args[4], CultureInfo.InvariantCulture) : 12.4;
            }
            else
                status = args.Length > 2 ? int.Parse(args[2]) : 0;
            from = target = status == 1 ? open : close;
            var input = new BlockingCollection<int>();
            new System.Threading.Thread(() =>
            {
                var stream = Console.OpenStandardInput();
                int b;
                while ((b = stream.ReadByte()) >= 0) input.Add(b);
                input.CompleteAdding();
            }) { IsBackground = true }.Start();
            var command = new StringBuilder();
            DateTime sent = DateTime.Now;
            while (!input.IsCompleted)
            {
                bool got = input.TryTake(out int b, 50);
                if (got && b != 'A' && b != '\n' && b != '\r') { command.Append((char)b); continue; }
                if (command.Length > 0)
                {
                    string text = command.ToString().Trim();
                    command.Clear();
                    Log("<- " + text);
                    Take(text, v4);
                }
                if (moving && Position() == target)
                {
                    moving = false;
                    from = target;
                    status = target == open ? 1 : 0;
                    if (!v4) Write(status + "A");
                }
                if (v4 && (DateTime.Now - sent).TotalMilliseconds >= 500)
                {
                    Write(Status(), false);
                    sent = DateTime.Now;
                }
            }
        }

        static void Take(string text, bool v4)
        {
            if (!int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int n)) return;
            if (n == 1500001) Write(v4 ? Status() : model + "A" + firmware + "A" + status + "A");
            else if (n == 1000 || n == 1001)
            {
                if (!v4 && status == 255) { Write("ErrorA"); return; }
                from = Position();
                target = n == 1001 ? open : close;
                started = DateTime.Now;
                moving = true;
            }
            else if (n >= 1 && n <= 255) brightness = n;
            else if (n == 9999) brightness = 0;
            else return;
            Log("   brightness " + brightness + ", cover " + Position().ToString("0.0", CultureInfo.InvariantCulture) + (moving ? " to " + target : ""));
        }

        // Where the cover is now.
        static double Position()
        {
            if (!moving) return from;
            double done = (DateTime.Now - started).TotalSeconds * DegreesPerSecond;
            return done >= Math.Abs(target - from) ? target : from + Math.Sign(target - from) * done;
        }

        static string Status() => string.Format(CultureInfo.InvariantCulture, "ZalteVanA{0}A{1:0.#}A{2:0.#}A{3:0.0}A{4:0.00}A",
            firmware, close, open, Position(), voltage);

        // Writes a reply; the status line sent unasked is not logged.
        static void Write(string reply, bool log = true)
        {
            if (log) Log("-> " + reply);
            byte[] bytes = Encoding.ASCII.GetBytes(reply);
            var output = Console.OpenStandardOutput();
            output.Write(bytes, 0, bytes.Length);
            output.Flush();
        }

        static void Log(string line) => Console.Error.WriteLine(line);
    }
}
