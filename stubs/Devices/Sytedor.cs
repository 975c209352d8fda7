// Stand-in for the Sytedor focuser drive (not the hardware): answers the ":<letter>[number]#" serial commands of
// 002's control pad (CtrlPad) and 058's (FormMain) from a small state. Replies are ":<letter><value>#" and a line
// end; moves, stops, settings and limits get none. The position runs towards its target at a fixed rate, jogs run
// towards a limit until stopped, and a target is held inside the limits. The words given make the version it
// reports (default "Sytedor Focuser Drive v1.3"), product=<type> its product type (default FDR60).
//   socat pty,raw,echo=0,link=/tmp/ttySytedor EXEC:"mono bin/Devices.exe sytedor [version words] [product=FDR51]"
using System;
using System.Globalization;
using System.Linq;

namespace Devices
{
    [Device("sytedor")]
    static class Sytedor
    {
        const long ClearedLimit = 999999;
        const double StepsPerSecond = 2000;
        static long from, target;                   // where the last move started, and where it goes
        static DateTime started = DateTime.Now;
        static long limitPos = ClearedLimit, limitNeg = -ClearedLimit;
        const double Temperature = 21.5, Humidity = 45;

        static long Position()
        {
            long travel = (long)((DateTime.Now - started).TotalSeconds * StepsPerSecond);
            return Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel;
        }

        static void MoveTo(long to)
        {
            from = Position();
            target = Math.Max(limitNeg, Math.Min(limitPos, to));
            started = DateTime.Now;
        }

        public static void Run(string[] args)
        {
            string[] words = args.Where(a => a != "" && !a.StartsWith("product=")).ToArray();
            string version = words.Length > 0 ? string.Join(" ", words) : "Sytedor Focuser Drive v1.3";
            string product = args.Where(a => a.StartsWith("product=")).Select(a => a.Substring(8)).DefaultIfEmpty("FDR60").Last();
            Text.Serve('#', command =>
            {
                int start = command.LastIndexOf(':');
                if (start < 0 || command.Length < start + 3) return null;
                char code = command[start + 1];
                string arg = command.Substring(start + 2, command.Length - start - 3);
                long value = 0;
                bool hasValue = long.TryParse(arg, NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
                string reply;
                switch (code)
                {
                    case 'I':
                        reply = string.Format(CultureInfo.InvariantCulture, "{0},{1:F2},{2:F2},{3},{4},{5}",
                            Position(), Temperature, Humidity, Position() != target ? 1 : 0, limitPos, limitNeg);
                        break;
                    case 'V': reply = version; break;
                    case 'q': reply = "," + product + ",SY20,0417"; break;
                    case 'G': reply = Position().ToString(CultureInfo.InvariantCulture); break;
                    case 'L': if (hasValue) MoveTo(value); return null;
                    case 'P': MoveTo(limitPos); return null;
                    case 'N': MoveTo(limitNeg); return null;
                    case 'H': MoveTo(0); return null;
                    case 'e': case 'a': case 'B': MoveTo(Position()); return null;   // stop; abort and end of a jog (058)
                    case 'Y': if (hasValue) { from = target = value; started = DateTime.Now; } return null;
                    // Without a number (058) the current position becomes the limit.
                    case 'W': limitPos = hasValue ? value : arg == "" ? Position() : limitPos; return null;
                    case 'Z': limitNeg = hasValue ? value : arg == "" ? Position() : limitNeg; return null;
                    case 'U': limitPos = ClearedLimit; return null;
                    case 'J': limitNeg = -ClearedLimit; return null;
                    default: return null;
                }
                return ":" + code + reply + "#\n";
            });
        }
    }
}
