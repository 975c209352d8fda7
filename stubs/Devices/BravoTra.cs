// Stand-in for the BravoTra focuser controller (not the hardware): answers the ":NN[arg]#" serial commands of the
// ASCOM.BravoTra driver from a small state. A reply is ":<value>#"; moves, halt and the compensation switch get none.
// The position runs towards its target at a fixed rate; a command it does not know gets an empty reply "#".
// The argument is the temperature in °C that it reports (default 21.45).
//   socat pty,raw,echo=0,link=/tmp/ttyBravoTra EXEC:"mono bin/Devices.exe bravotra 21.45"
using System;
using System.Globalization;

namespace Devices
{
    [Device("bravotra")]
    static class BravoTra
    {
        const double StepsPerSecond = 10000;
        const int MaxStep = 30000;
        static int from = 12000, target = 12000;     // where the last move started, and where it goes
        static DateTime started = DateTime.Now;
        const decimal StepSize = 3.2m;
        const bool TempCompAvailable = true;
        static bool tempComp;

        static int Position()
        {
            int travel = (int)((DateTime.Now - started).TotalSeconds * StepsPerSecond);
            return Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel;
        }

        public static void Run(string[] args)
        {
            decimal temperature = args.Length > 0 ? decimal.Parse(args[0], CultureInfo.InvariantCulture) : 21.45m;
            Text.Serve('#', command =>
            {
                string code = command.Length >= 4 ? command.Substring(1, 2) : "";
                string arg = command.Length > 4 ? command.Substring(3, command.Length - 4) : "";
                object value;
                switch (code)
                {
                    case "00": value = Position(); break;
                    case "01": value = Position() != target ? 1 : 0; break;
                    case "02": value = "OK"; break;
                    case "03": value = 291; break;
                    case "04": value = "BravoTraFocuserPro"; break;
                    case "05":
                        from = Position();
                        target = int.Parse(arg, CultureInfo.InvariantCulture);
                        started = DateTime.Now;
                        return null;
                    case "06": value = temperature; break;
                    case "08": value = MaxStep; break;
                    case "23": tempComp = arg == "1"; return null;
                    case "24": value = tempComp ? 1 : 0; break;
                    case "25": value = TempCompAvailable ? 1 : 0; break;
                    case "27": from = target = Position(); return null;
                    case "33": value = StepSize; break;
                    default: return "#";
                }
                return ":" + Convert.ToString(value, CultureInfo.InvariantCulture) + "#";
            });
        }
    }
}
