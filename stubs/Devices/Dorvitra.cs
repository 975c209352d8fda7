// Stand-in for a DorviTra DRO motor controller (not the hardware): answers the one-line commands of the
// ASCOM.Dorvitra motor (N X S P Pn Gn H M T C Cn F K R Rn, each ended by a newline) from a small state, one line
// back each. The position runs towards its target at a fixed rate and stays within 0..max; a command it does
// not know gets "E". Settings as name=value arguments (defaults: a focuser):
//   name=DRO-F max=50000 step=2.5 pos=25000 temp=10.5 coef=20 full=0 speed=5000
//   socat pty,raw,echo=0,link=/tmp/ttyDorvitra EXEC:"mono bin/Devices.exe dorvitra"
//   socat pty,raw,echo=0,link=/tmp/ttyDorvitraRot EXEC:"mono bin/Devices.exe dorvitra name=DRO-R max=65535 step=0.01 pos=32767"
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Devices
{
    [Device("dorvitra")]
    static class Dorvitra
    {
        static int from, target;                      // where the last move started, and where it goes
        static DateTime started = DateTime.Now;
        static double speed;
        static bool tempComp, reverse;

        static int Position()
        {
            int travel = (int)((DateTime.Now - started).TotalSeconds * speed);
            return Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel;
        }

        public static void Run(string[] args)
        {
            var set = new Dictionary<string, string> { ["name"] = "DRO-F", ["max"] = "50000", ["step"] = "2.5", ["pos"] = "25000",
                ["temp"] = "10.5", ["coef"] = "20", ["full"] = "0", ["speed"] = "5000" };
            foreach (string[] a in args.Select(a => a.Split(new[] { '=' }, 2)))
                set[a[0]] = a[1];
            int max = int.Parse(set["max"], CultureInfo.InvariantCulture);
            from = target = int.Parse(set["pos"], CultureInfo.InvariantCulture);
            speed = double.Parse(set["speed"], CultureInfo.InvariantCulture);
            Text.Serve('\n', line =>
            {
                string command = line.Trim();
                string code = command.Length > 0 ? command.Substring(0, 1) : "", arg = command.Length > 1 ? command.Substring(1) : "";
                switch (code + (arg == "" ? "" : "n"))
                {
                    case "N": return set["name"] + "\n";
                    case "X": return set["max"] + "\n";
                    case "S": return set["step"] + "\n";
                    case "T": return set["temp"] + "\n";
                    case "F": return set["full"] + "\n";
                    case "K": return set["coef"] + "\n";
                    case "P": return Position() + "\n";
                    case "M": return (Position() != target ? "1" : "0") + "\n";
                    case "C": return (tempComp ? "1" : "0") + "\n";
                    case "R": return (reverse ? "1" : "0") + "\n";
                    case "Cn": tempComp = arg == "1"; return arg + "\n";
                    case "Rn": reverse = arg == "1"; return arg + "\n";
                    case "H": from = target = Position(); return "0\n";
                    case "Pn":
                    case "Gn":
                        int n = Math.Max(0, Math.Min(max, int.Parse(arg, CultureInfo.InvariantCulture)));
                        if (code == "P") from = target = n;
                        else { from = Position(); target = n; started = DateTime.Now; }
                        return n + "\n";
                    default: return "E\n";
                }
            });
        }
    }
}
