// Stand-in for the qfoc focuser (not the hardware): answers the JSON commands of the ASCOM.qfoc driver from a small
// state. Commands and replies are flat JSON objects with no terminator; a reply carries the command's cmd_id as
// "idx". The position runs towards its target at the speed set (normal or high); when a move ends, at its target or
// on "stop", the focuser sends its position unasked, as it answers "pos": {"idx":5,"pos":n}. Temperatures are sent
// in thousandths of a degree, "c_t" the board's and "o_t" the outer sensor's; the arguments give them in °C
// (default 21.5 and 8.25). A command it does not know gets no reply.
//   socat pty,raw,echo=0,link=/tmp/ttyQfoc EXEC:"mono bin/Devices.exe qfoc 21.5 8.25"
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Devices
{
    [Device("qfoc")]
    static class Qfoc
    {
        const string Version = "2.1.0";
        static int from, target;                  // where the last move started, and where it goes
        static DateTime started = DateTime.Now;
        static bool moving, keepForce, reverse;
        static int speed;                         // 0 normal, -2 high
        static readonly object state = new object();
        static Stream output;

        static int Position()
        {
            int travel = (int)((DateTime.Now - started).TotalSeconds * (speed < 0 ? 8000 : 2000));
            return Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel;
        }

        static void Send(string reply)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(reply);
            lock (output)
            {
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            }
        }

        static string Answer(Dictionary<string, string> command, double chip, double outer)
        {
            string idx = command.TryGetValue("cmd_id", out string id) ? id : "";
            int Arg(string name) => command.TryGetValue(name, out string v) ? int.Parse(v, CultureInfo.InvariantCulture) : 0;
            switch (idx)
            {
                case "1": return "{\"idx\":1,\"version\":\"" + Version + "\"}";
                case "3": from = target = Position(); break;
                case "4": return "{\"idx\":4,\"o_t\":" + (int)Math.Round(outer * 1000) + ",\"c_t\":" + (int)Math.Round(chip * 1000) + "}";
                case "5": return "{\"idx\":5,\"pos\":" + Position() + "}";
                case "6": from = Position(); target = Arg("tar"); started = DateTime.Now; moving = true; break;
                case "7": reverse = Arg("rev") == 1; break;
                case "11": from = target = Arg("init_val"); moving = false; break;
                case "12": keepForce = Arg("force") == 1; break;
                case "13": from = Position(); started = DateTime.Now; speed = Arg("speed"); break;
                default: return null;
            }
            return "{\"idx\":" + idx + "}";
        }

        public static void Run(string[] args)
        {
            double chip = args.Length > 0 ? double.Parse(args[0], CultureInfo.InvariantCulture) : 21.5;
            double outer = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 8.25;
            output = Console.OpenStandardOutput();
            new Thread(() =>
            {
                while (true)
                {
                    Thread.Sleep(20);
                    lock (state)
                    {
                        if (!moving || Position() != target) continue;
                        moving = false;
                        Send("{\"idx\":5,\"pos\":" + target + "}");
                        Console.Error.WriteLine("-> {\"idx\":5,\"pos\":" + target + "}");
                    }
                }
            }) { IsBackground = true }.Start();

            Stream input = Console.OpenStandardInput();
            var command = new StringBuilder();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                if (command.Length == 0 && b != '{') continue;
                command.Append((char)b);
                if (b != '}') continue;
                string text = command.ToString();
                command.Clear();
                var fields = Regex.Matches(text, "\"(\\w+)\"\\s*:\\s*(\"[^\"]*\"|-?[0-9]+)").Cast<Match>()
                    .ToDictionary(m => m.Groups[1].Value, m => m.Groups[2].Value.Trim('"'));
                string reply;
                lock (state) reply = Answer(fields, chip, outer);
                Console.Error.WriteLine("<- " + text + (reply == null ? "" : "  -> " + reply) + (Regex.IsMatch(text, "\"cmd_id\":(7|12|13)\\b")
                    ? "  (speed " + speed + ", keep force " + (keepForce ? 1 : 0) + ", reverse " + (reverse ? 1 : 0) + ")" : ""));
                if (reply != null) Send(reply);
            }
        }
    }
}
