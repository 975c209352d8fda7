// Stand-in for the German-mount controllers on the ":GSP#" command set (not the hardware): answers the serial
// commands of the SelteDex (047/057), GalraLix (056) and DorraLia (105) Telescope drivers from a small state:
// where the mount points (moving towards a goto target or its park position at the slew speed, moved on an
// axis at the speed that ":SSV" set, nudged by guide pulses and offset rates), parked, tracking, the site and
// the clock (sidereal time and pier side computed from them).
// A command ends with '#' (the drivers mostly send "#\n"); each one is answered with a line ending "#\n": a
// query with its value, a setting or move with "=OK#", a command it does not know with "=?#".
// A parked mount does not move until it is unparked (":IP#").
//   socat pty,raw,echo=0,link=/tmp/ttySelteDex EXEC:"mono bin/Devices.exe gspmount"
// Argument "borealis": the layout of the Borealis controllers (105), whose RA and time carry a sign ("=+02:..").
// Argument "mc3" (056) or "borealis" (105): the moves that these drivers send without reading an answer
// (":Me#" ":Mw#" ":Mn#" ":Ms#", ":MTP#", ":MGT..#", and ":IP#" unless the newline of a read follows it) get none.
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using static Devices.Sky;

namespace Devices
{
    [Device("gspmount")]
    static class GspMount
    {
        const double SlewSpeed = 10.0;              // degrees a second on each axis
        const double Sidereal = 1.0 / 240;          // degrees a second: ":SSV 1"
        const double GuideSpeed = 0.5 * Sidereal;
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static double ra = 2, dec = 45, goalRa, goalDec, parkRa = 2, parkDec = 45;   // hours, degrees
        static bool slewing, parking, parked = true, tracking;
        static int moveRa, moveDec;                 // -1, 0, +1: RA up (east) / down (west), Dec up (north) / down
        static double speed = 1;                    // multiples of the sidereal rate
        static double raRate, decRate;              // offsets: seconds of RA a second, arcseconds a second
        static double latitude = 52.2, longitude = 18.7;
        static TimeSpan clockOffset;
        static DateTime last = DateTime.UtcNow;
        static string lead = "";                    // what the Borealis layout puts before RA and time

        static DateTime Clock => DateTime.UtcNow + clockOffset;

        static double Lst => Sky.Lst(Clock, longitude);

        // Brings the position up to now.
        static void Advance()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (parked) return;
            if (slewing)
            {
                double dRa = Mod(goalRa - ra + 12, 24) - 12, dDec = goalDec - dec, step = SlewSpeed * dt;
                ra = Mod(ra + Math.Sign(dRa) * Math.Min(Math.Abs(dRa), step / 15), 24);
                dec += Math.Sign(dDec) * Math.Min(Math.Abs(dDec), step);
                if (Math.Abs(dRa) * 15 <= step && Math.Abs(dDec) <= step)
                {
                    slewing = false;
                    if (parking) { parked = true; tracking = false; }
                    parking = false;
                }
            }
            ra = Mod(ra + moveRa * speed * Sidereal * dt / 15 + raRate * dt / 3600, 24);
            dec = Math.Max(-90, Math.Min(90, dec + moveDec * speed * Sidereal * dt + decRate * dt / 3600));
        }

        static string Sexagesimal(double value, bool sign)
        {
            long hundredths = (long)Math.Round(Math.Abs(value) * 360000);
            return (sign ? (value < 0 ? "-" : "+") : "") + (hundredths / 360000).ToString("00") + ":" + (hundredths / 6000 % 60).ToString("00")
                + ":" + (hundredths / 100 % 60).ToString("00") + "." + (hundredths % 100).ToString("00");
        }

        static double Angle(string d, string m, string s) => double.Parse(d, Inv) + double.Parse(m, Inv) / 60 + double.Parse(s, Inv) / 3600;

        static bool Position(string text, out double r, out double d)
        {
            Match m = Regex.Match(text, @"(\d+):(\d+):([\d.]+)/([+-]?)(\d+):(\d+):([\d.]+)");
            r = m.Success ? Angle(m.Groups[1].Value, m.Groups[2].Value, m.Groups[3].Value) : 0;
            d = m.Success ? (m.Groups[4].Value == "-" ? -1 : 1) * Angle(m.Groups[5].Value, m.Groups[6].Value, m.Groups[7].Value) : 0;
            return m.Success;
        }

        // The answer to one command (its '#' included).
        static string Answer(string command)
        {
            Advance();
            string arg = command.Length > 4 ? command.Substring(4, command.Length - 5).Trim() : "";
            Match m;
            switch (command.Substring(0, Math.Min(4, command.Length)))
            {
                case ":GVH": return "=" + (lead == "" ? "MC3" : "Borealis") + " 3.52";
                case ":GSP": return "=" + lead + Sexagesimal(ra, false) + "/" + Sexagesimal(dec, true);
                case ":GSS": return "=" + (parked ? "P" : slewing ? "G" : moveRa != 0 || moveDec != 0 ? "M" : tracking ? "T" : "N");
                case ":GMF": return Mod(Lst - ra, 24) < 12 ? "=E" : "=W";
                case ":GTS": return "=" + lead + Sexagesimal(Lst, false);
                case ":GTU": return "=" + Clock.ToString("yyyy.MM.dd:HH.mm.ss", Inv);
                case ":STU":
                    if (!DateTime.TryParseExact(arg, "yyyy.MM.dd:HH.mm.ss", Inv, DateTimeStyles.AdjustToUniversal, out DateTime set)) return "=?";
                    clockOffset = set - DateTime.UtcNow;
                    return "=OK";
                case ":GOP":
                    return "=" + (latitude < 0 ? "S" : "N") + Sexagesimal(Math.Abs(latitude), false).Substring(0, 8) + ";"
                        + (longitude < 0 ? "W" : "E") + "0" + Sexagesimal(Math.Abs(longitude), false).Substring(0, 8);
                case ":SOP":
                    m = Regex.Match(arg, @"([NS])(\d+):(\d+);([EW])(\d+):(\d+)");
                    if (!m.Success) return "=?";
                    latitude = (m.Groups[1].Value == "S" ? -1 : 1) * Angle(m.Groups[2].Value, m.Groups[3].Value, "0");
                    longitude = (m.Groups[4].Value == "W" ? -1 : 1) * Angle(m.Groups[5].Value, m.Groups[6].Value, "0");
                    return "=OK";
                case ":SST": return Position(arg, out goalRa, out goalDec) ? "=OK" : "=?";
                case ":MTS":
                    if (!parked) { slewing = true; parking = false; }
                    return "=OK";
                case ":SSP":
                    if (!Position(arg, out double r, out double d)) return "=?";
                    ra = r; dec = d;
                    return "=OK";
                case ":MTP":
                    if (!parked) { goalRa = parkRa; goalDec = parkDec; slewing = parking = true; moveRa = moveDec = 0; }
                    return "=OK";
                case ":SPP": parkRa = ra; parkDec = dec; return "=OK";
                case ":IP#": parked = false; return "=OK";
                case ":IE#": return "=OK";
                case ":SSR": tracking = arg == "S"; return "=OK";
                case ":SSV": speed = double.Parse(arg, Inv); return "=OK";
                case ":Me#": case ":Mw#": case ":Mn#": case ":Ms#":
                    if (parked) return "=OK";
                    if (command[2] == 'e' || command[2] == 'w') moveRa = command[2] == 'e' ? 1 : -1;
                    else moveDec = command[2] == 'n' ? 1 : -1;
                    return "=OK";
                case ":Qw#": moveRa = 0; return "=OK";
                case ":Qn#": moveDec = 0; return "=OK";
                case ":Q#": slewing = parking = false; moveRa = moveDec = 0; return "=OK";
                case ":MGO":
                    double rate = int.Parse(arg.Substring(1), Inv) * (command[4] == 'W' || command[4] == 'N' ? 1 : -1);
                    if (command[4] == 'W' || command[4] == 'E') raRate = rate / 1024; else decRate = rate / 68;
                    return "=OK";
                case ":MGT":
                    double pulse = parked ? 0 : GuideSpeed * int.Parse(arg.Substring(1), Inv) / 1000;
                    if (command[4] == 'N' || command[4] == 'S') dec += command[4] == 'N' ? pulse : -pulse;
                    else ra = Mod(ra + (command[4] == 'E' ? pulse : -pulse) / 15, 24);
                    return "=OK";
                default: return "=?";
            }
        }

        public static void Run(string[] args)
        {
            if (args.Length > 0 && args[0] == "borealis") lead = "+";
            bool blindMoves = args.Length > 0 && (args[0] == "mc3" || args[0] == "borealis");
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            string command = "";
            for (int b; (b = input.ReadByte()) >= 0; )
            {
                // The newline after a command that waits for its answer comes in front of the next one.
                if (b != '\r' && b != '\n') command += (char)b;
                if (b != '#') continue;
                string reply = Answer(command) + "#\n", next = "";
                bool blind = blindMoves && Regex.IsMatch(command, "^:(M[ewns]#|MTP#|MGT)");
                if (blindMoves && command == ":IP#" && (b = input.ReadByte()) != '\n')
                {
                    blind = true;
                    if (b >= 0) next = ((char)b).ToString();
                }
                Console.Error.WriteLine("<- " + command + (blind ? "" : "  -> " + reply));
                command = next;
                if (blind) continue;
                byte[] bytes = Encoding.ASCII.GetBytes(reply);
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            }
        }
    }
}
