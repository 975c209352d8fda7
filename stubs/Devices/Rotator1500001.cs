// Stand-in for the field rotators of the "1500001" serial protocol (not the hardware), as the drivers of parts 052,
// 053 and 054 talk to them. It is started with the identity that a driver looks for, and answers the probe
// "1500001\n" with "<identity>A<firmware>A". A move is a signed step count sent as text with no terminator (a
// command ends when the line goes quiet); the rotator turns at a fixed rate and then replies with the signed degrees
// it turned, "<degrees>A". "Stop" ends a move at once and gets that reply early. Other numbers from 1500000 up are
// control codes (a driver sends "1500010" before a move and reads nothing back): taken, no answer.
//   socat pty,raw,echo=0,link=/dev/ttyUSB0 EXEC:"mono bin/Devices.exe rotator1500001 QuateBex"
// (stubs/Devices/Rotator1500001.sh runs a command where this port is the only one.)
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("rotator1500001")]
    static class Rotator1500001
    {
        const string Firmware = "20240101";
        const double DegreesPerSecond = 20;
        static double position;                     // degrees, as the rotator turned since it was started
        static double move;                         // the running move, degrees (0: none)
        static DateTime started;

        // Steps a degree and the offset added to each count, by the identity of the model.
        static (double steps, int offset) Model(string identity)
        {
            switch (identity)
            {
                case "WandererMasterRotator": return (106, 0);
                case "SyvoRix": return (1142, 1000000);
                case "QuateBex": return (133, 0);
                default: throw new ArgumentException("unknown identity " + identity);
            }
        }

        public static void Run(string[] args)
        {
            string identity = args.Length > 0 ? args[0] : "";
            var (steps, offset) = Model(identity);
            var input = new BlockingCollection<int>();
            new Thread(() =>
            {
                var stream = Console.OpenStandardInput();
                int b;
                while ((b = stream.ReadByte()) >= 0) input.Add(b);
                input.CompleteAdding();
            }) { IsBackground = true }.Start();
            var command = new StringBuilder();
            while (!input.IsCompleted)
            {
                bool got = input.TryTake(out int b, 50);
                if (got && b != '\n' && b != '\r') { command.Append((char)b); continue; }
                if (command.Length > 0)
                {
                    string text = command.ToString().Trim();
                    command.Clear();
                    Log("<- " + text);
                    if (text == "1500001") Write(identity + "A" + Firmware + "A");
                    else if (text == "Stop") { if (move != 0) Write(End()); }
                    else if (long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out long n) && n < 1500000)
                    {
                        if (move != 0) End();
                        move = (n - offset) / steps;
                        started = DateTime.Now;
                        if (move == 0) Write("0.00A");
                    }
                }
                if (move != 0 && Turned() == move) Write(End());
            }
        }

        // Degrees turned by the running move so far.
        static double Turned()
        {
            double done = (DateTime.Now - started).TotalSeconds * DegreesPerSecond;
            return done >= Math.Abs(move) ? move : Math.Sign(move) * done;
        }

        // Ends the running move where it is: its reply.
        static string End()
        {
            double turned = Turned();
            position += turned;
            move = 0;
            return turned.ToString("0.00", CultureInfo.InvariantCulture) + "A";
        }

        static void Write(string reply)
        {
            Log("-> " + reply + "  at " + position.ToString("0.00", CultureInfo.InvariantCulture));
            byte[] bytes = Encoding.ASCII.GetBytes(reply);
            var output = Console.OpenStandardOutput();
            output.Write(bytes, 0, bytes.Length);
            output.Flush();
        }

        static void Log(string line) => Console.Error.WriteLine(line);
    }
}
