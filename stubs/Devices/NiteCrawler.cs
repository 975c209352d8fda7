// Stand-in for the NiteCrawler focuser and rotator controller (not the hardware): answers the '#'-terminated serial
// commands of the ASCOM.NiteCrawler drivers from a small state. "PV", "PS", "PU" give firmware, serial number and user
// text; "PF" the type, naming the rotator size given as the first argument (2.5, 3.0 or 3.5; default 3.0); "GT" the
// temperature in tenths of a degree, 21.5 °C at the start and drifting by the second argument in °C a second.
// Axis n (1 focuser, 2 rotator): "nGP" position, "nGN" target, "nGM" 1 while moving, "nSN <steps>" sets the target,
// "nSM" starts the move to it, "nSQ" stops where the axis is. Positions run towards their targets at a fixed rate.
// Every command gets a reply ending in '#': "#" alone where there is no value, or the command is unknown.
//   socat pty,raw,echo=0,link=/tmp/ttyNiteCrawler EXEC:"mono bin/Devices.exe nitecrawler 3.0 -0.05"
using System;
using System.Globalization;

namespace Devices
{
    [Device("nitecrawler")]
    static class NiteCrawler
    {
        class Axis
        {
            public double Rate;                     // steps a second
            public int From, To, Target;            // where the running move started and goes; the target set
            public DateTime Started = DateTime.Now;

            public int Position()
            {
                int travel = (int)((DateTime.Now - Started).TotalSeconds * Rate);
                return Math.Abs(To - From) <= travel ? To : From + Math.Sign(To - From) * travel;
            }
        }

        static readonly Axis[] axes =
        {
            new Axis { Rate = 10000, From = 5000, To = 5000, Target = 5000 },
            new Axis { Rate = 100000 },
        };
        static readonly DateTime start = DateTime.Now;

        public static void Run(string[] args)
        {
            string size = args.Length > 0 ? args[0] : "3.0";
            double drift = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 0;
            Text.Serve('#', command =>
            {
                command = command.TrimEnd('#');
                object value = null;
                switch (command)
                {
                    case "PV": return "3.1#";
                    case "PS": return "NC20417#";
                    case "PU": return "Roof observatory#";
                    case "PF": return "NiteCrawler WR" + size.Replace(".", "") + " " + size + "#";
                    case "GT": return (int)Math.Round((21.5 + drift * (DateTime.Now - start).TotalSeconds) * 10) + "#";
                }
                int n = command.Length >= 3 ? command[0] - '1' : -1;
                if (n < 0 || n > 1) return "#";
                Axis axis = axes[n];
                switch (command.Substring(1, 2))
                {
                    case "GP": value = axis.Position(); break;
                    case "GN": value = axis.Target; break;
                    case "GM": value = axis.Position() != axis.To ? 1 : 0; break;
                    case "SN": axis.Target = int.Parse(command.Substring(3).Trim(), CultureInfo.InvariantCulture); break;
                    case "SM": axis.From = axis.Position(); axis.To = axis.Target; axis.Started = DateTime.Now; break;
                    case "SQ": axis.From = axis.To = axis.Target = axis.Position(); break;
                }
                return Convert.ToString(value, CultureInfo.InvariantCulture) + "#";
            });
        }
    }
}
