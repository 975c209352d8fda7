// Stand-in for the SESTO SENSO (v1) focuser (not the hardware): answers the "#XX[arg]!" serial commands of the
// ASCOM.SestoSenso driver from a small state, each reply a line ending in "\r". A move (#GTnnnnnnn!) runs at a
// fixed rate, reports the position every 100 ms and "GTok!" when it arrives; #MA! (halt) and #MF! (motor free)
// stop it. The temperature drifts from its start value by "drift" degrees a second. Arguments name=value replace
// the starting state: pos, max, fw, temp, drift (e.g. fw=2.x gives a firmware answer that the driver refuses).
//   socat pty,raw,echo=0,link=/dev/ttyACM38 EXEC:"mono bin/Devices.exe sestosenso"
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("sestosenso")]
    static class SestoSenso
    {
        const double StepsPerSecond = 4000;

        static readonly Dictionary<string, string> state = new Dictionary<string, string>
        {
            ["POS"] = "10000", ["MAX"] = "150000", ["FW"] = "1.2", ["TEMP"] = "18.5", ["DRIFT"] = "0", ["BACKLASH"] = "0",
        };

        static readonly object sync = new object();
        static readonly Stream output = Console.OpenStandardOutput();
        static readonly DateTime boot = DateTime.Now;
        static double from, target;
        static DateTime started = DateTime.Now;
        static int move;     // counts the moves; a report thread ends when its move is no longer the latest

        static double Parse(string v) => double.Parse(v, CultureInfo.InvariantCulture);

        static int Position()
        {
            double travel = (DateTime.Now - started).TotalSeconds * StepsPerSecond;
            return (int)(Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel);
        }

        static string Temperature() =>
            (Parse(state["TEMP"]) + Parse(state["DRIFT"]) * (DateTime.Now - boot).TotalSeconds).ToString("0.00", CultureInfo.InvariantCulture);

        public static void Run(string[] args)
        {
            foreach (string arg in args.Where(a => a.Contains("=")))
                state[arg.Substring(0, arg.IndexOf('=')).ToUpperInvariant()] = arg.Substring(arg.IndexOf('=') + 1);
            from = target = Parse(state["POS"]);
            Text.Serve('!', command =>
            {
                command = command.Trim();
                string code = command.Length >= 4 ? command.Substring(1, 2) : "";
                string arg = command.Length > 4 ? command.Substring(3, command.Length - 4) : "";
                switch (code)
                {
                    case "QF": return state["FW"] + "\r";
                    case "QM": return "QM;" + state["MAX"] + "!\r";
                    case "QP": lock (sync) return Position() + "\r";
                    case "QT": return Temperature() + "\r";
                    case "GT": GoTo(Math.Min(Parse(arg), Parse(state["MAX"]))); return null;
                    case "MA": case "MF": Stop(); return code + "ok!\r";
                    case "SP": lock (sync) { move++; from = target = Parse(arg); } return "SPok!\r";
                    case "SB": state["BACKLASH"] = arg; return "SBok!\r";
                    case "PS": case "AD": return code + "ok!\r";
                    default: return null;
                }
            });
        }

        static void Stop()
        {
            lock (sync) { move++; from = target = Position(); }
        }

        static void GoTo(double to)
        {
            int id;
            lock (sync) { id = ++move; from = Position(); target = to; started = DateTime.Now; }
            new Thread(() =>
            {
                bool arrived = false;
                while (!arrived)
                {
                    Thread.Sleep(100);
                    lock (sync)
                    {
                        if (id != move) return;
                        arrived = Position() == target;
                        Write(Position() + "\r" + (arrived ? "GTok!\r" : ""));
                    }
                }
            }) { IsBackground = true }.Start();
        }

        static void Write(string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            output.Write(bytes, 0, bytes.Length);
            output.Flush();
        }
    }
}
