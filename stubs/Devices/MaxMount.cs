// Stand-in for the MaxMount German mount (not the hardware): answers the LX200-like ":XX#" serial commands of
// the ASCOM.MaxMount driver (024) from a small state: where the mount points (moving towards a goto target,
// its home or its park position at the slew speed on each axis, nudged by guide pulses), the target, the site,
// the clock (local time, its offset from UTC, sidereal time, altitude and azimuth computed from them), the
// tracking frequency, the side of the pier (the Dec axis angle ":Gm#" passes 90 when the mount went to a target
// east of the meridian), the home search and the park.
// Replies: queries end with '#'; the set commands answer one character, '1' taken or '0' refused; ":h?#" one
// character ('2' searching, '1' found, '0' not found or stopped); a goto ":MS#" '0', or '1' and "Object Below
// Horizon#"; ":D#" a bar while moving, else "#"; moves, stops and the precision toggle nothing, nor a command it
// does not know. Angles come in low precision (DDßMM, RA HH:MM.T) until ":U#" toggles to DDßMM:SS / HH:MM:SS;
// ß is character 223. The site's longitude is positive to the west, as the mount gives it.
//   socat pty,raw,echo=0,link=/dev/ttyUSB23 EXEC:"mono bin/Devices.exe maxmount"      (COM port 24)
// Arguments: the site's latitude and longitude (degrees, east positive; default 42.5 and -71.1).
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using static Devices.Sky;

namespace Devices
{
    [Device("maxmount")]
    static class MaxMount
    {
        const double SlewSpeed = 4.0;               // degrees a second, on each axis
        const double GuideSpeed = 7.5 / 3600;       // degrees a second: half the sidereal rate
        const char Deg = (char)223;
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        static double ha = 0, dec = 90;             // where the mount points: hour angle (hours), degrees; it starts,
                                                    // homes and parks at the pole on the meridian
        static double goalHa, goalDec, targetRa = 0, targetDec = 0;
        static bool slewing, tracking = true, homing, flipped, longFormat;
        static char home = '0';
        static double latitude = 42.5, longitudeWest = 71.1, frequency = 60.1;
        static DateTime last = DateTime.UtcNow;

        static double Lst => Sky.Lst(DateTime.UtcNow, -longitudeWest);

        static double Ra => Mod(Lst - ha, 24);

        static double UtcOffset => Math.Round(longitudeWest / 15);     // hours to add to local time for UTC

        // Brings the mount up to now: a move runs on; a tracking mount keeps its right ascension (its hour
        // angle grows with the sidereal time), a parked one its hour angle.
        static void Update()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (tracking) ha = Mod(ha + dt * 1.00273790935 / 3600 + 12, 24) - 12;
            if (!slewing) return;
            if (tracking) goalHa += dt * 1.00273790935 / 3600;
            ha = Toward(ha, goalHa, SlewSpeed * dt / 15);
            dec = Toward(dec, goalDec, SlewSpeed * dt);
            if (ha != goalHa || dec != goalDec) return;
            slewing = false;
            if (homing) { homing = false; home = '1'; }
        }

        static void MoveTo(double toHa, double toDec)
        {
            goalHa = Mod(toHa + 12, 24) - 12;
            goalDec = toDec;
            slewing = true;
            homing = false;
            tracking = true;
        }

        static string Answer(string cmd)
        {
            Update();
            bool f = longFormat;
            DateTime local = DateTime.UtcNow.AddHours(-UtcOffset);
            switch (cmd)
            {
                case "GR": return Hms(Ra, f) + "#";
                case "GD": return Dms(dec, 2, true, f, Deg) + "#";
                case "Gr": return Hms(targetRa, f) + "#";
                case "Gd": return Dms(targetDec, 2, true, f, Deg) + "#";
                case "GA": return Dms(Horizon(ha, dec, latitude).alt, 2, true, f, Deg) + "#";
                case "GZ": return Dms(Horizon(ha, dec, latitude).az, 3, false, f, Deg) + "#";
                case "Gm": return Dms(flipped ? 180 - dec : dec, 3, true, true, Deg) + "#";
                case "GS": return Hms(Lst, true) + "#";
                case "Gt": return Dms(latitude, 2, true, false, Deg) + "#";
                case "Gg": return Dms(longitudeWest, 3, true, false, Deg) + "#";
                case "GC": return local.ToString("MM/dd/yy", Inv) + "#";
                case "GL": return local.ToString("HH:mm:ss", Inv) + "#";
                case "GG": return UtcOffset.ToString("+00.0;-00.0", Inv) + "#";
                case "GT": return frequency.ToString("+00.0;-00.0", Inv) + "#";
                case "GVP": return "MaxMount#";
                case "GVN": return "2.31#";
                case "GVD": return "Jan 26 2012#";
                case "GVT": return "10:15:00#";
                case "U": longFormat = !longFormat; return null;
                case "D": return slewing ? "\x7f#" : "#";
                case "Q":
                    slewing = false;
                    if (homing) { homing = false; home = '0'; }
                    return null;
                case "MS":
                    double toHa = Lst - targetRa;
                    if (Horizon(toHa, targetDec, latitude).alt < 0) return "1Object Below Horizon#";
                    flipped = Mod(toHa + 12, 24) - 12 < 0;
                    MoveTo(toHa, targetDec);
                    return "0";
                case "hF": MoveTo(0, 90); flipped = false; homing = true; home = '2'; return null;
                case "h?": return home.ToString();
                case "hP": MoveTo(0, 90); flipped = false; tracking = false; return null;   // parked: it stays there
            }
            Match m;
            if ((m = Regex.Match(cmd, @"^S([rdatgz])(.+)$")).Success)
            {
                double v = Sexagesimal(m.Groups[2].Value);
                switch (m.Groups[1].Value)
                {
                    case "r": if (v >= 24) return "0"; targetRa = v; break;
                    case "d": if (Math.Abs(v) > 90) return "0"; targetDec = v; break;
                    case "a": if (Math.Abs(v) > 90) return "0"; break;     // an alt-az target: the driver starts no
                    case "z": if (v < 0 || v >= 360) return "0"; break;    // alt-az slew (":MA#"), so it is not kept
                    case "t": if (Math.Abs(v) > 90) return "0"; latitude = v; break;
                    case "g": if (Math.Abs(v) > 180) return "0"; longitudeWest = v; break;
                }
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^ST(\d+\.\d)$")).Success)
            {
                double v = double.Parse(m.Groups[1].Value, Inv);
                if (v < 56.4 || v > 60.1) return "0";
                frequency = v;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^Mg([nsew])(\d+)$")).Success)
            {
                double step = GuideSpeed * int.Parse(m.Groups[2].Value) / 1000;
                switch (m.Groups[1].Value)
                {
                    case "n": dec = Math.Min(90, dec + step); break;
                    case "s": dec = Math.Max(-90, dec - step); break;
                    case "e": ha -= step / 15; break;
                    case "w": ha += step / 15; break;
                }
                return null;
            }
            return null;
        }

        public static void Run(string[] args)
        {
            if (args.Length > 0) latitude = double.Parse(args[0], Inv);
            if (args.Length > 1) longitudeWest = -double.Parse(args[1], Inv);
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            StringBuilder frame = null;                 // inside ":...#"
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                if (frame == null) { if (b == ':') frame = new StringBuilder(); continue; }
                if (b != '#') { frame.Append((char)b); continue; }
                string command = frame.ToString(), answer = Answer(command);
                frame = null;
                Console.Error.WriteLine("<- " + command + (answer == null ? "" : "  -> " + answer));
                if (answer == null) continue;
                byte[] reply = Latin1.GetBytes(answer);
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }
    }
}
