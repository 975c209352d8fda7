// Stand-in for the Pulsar telescope controller (not the hardware): answers the "#:cmd#" serial commands of the
// ASCOM.Pulsar driver (066) from a small state: where the mount points (moving towards a goto or park position
// at the slew speed, or nudged at the guide speed), tracking and its rate, the park state, the site and the
// clock (sidereal time, altitude and azimuth computed from them), the settings that the advanced setup reads
// and writes, and a PEC table that a recording fills from the east/west moves made while it runs.
// Replies: queries end with "#"; target, time and setting commands answer one character, "1" or "0"; moves,
// stops, the format toggle and the tracking switch answer nothing; a command it does not know gets "#".
// A goto ("MS") answers "0#", or "1" and the reason when the target is below the horizon. A park ("YH") answers
// "0#" when parked already or while the handset is in the PEC menu (recording, or asking to save).
// "#:YPD#" answers "1", then each "o" (outside a frame) the next 40 bytes of the PEC table.
//   socat pty,raw,echo=0,link=/dev/ttyUSB26 EXEC:"mono bin/Devices.exe pulsar"      (COM 27)
// Argument: the date that the controller's clock starts at, MM/DD/YY (else today's UTC date).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using static Devices.Sky;

namespace Devices
{
    [Device("pulsar")]
    static class Pulsar
    {
        const double SlewSpeed = 15.0;              // degrees a second, on each axis
        const double GuideSpeed = 7.5 / 3600;       // degrees a second: half the sidereal rate
        const double PecSeconds = 8;                // one recording (a worm turn)
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static double ra = 2, dec = 30, targetRa = 2, targetDec = 30, goalRa, goalDec;   // hours, degrees
        static bool slewing, parking, parked, longFormat;
        static int tracking = 1;                    // rate 1-6; 0 off
        static readonly HashSet<char> moving = new HashSet<char>();   // guide moves running: n s e w
        static TimeSpan clockOffset;                // controller clock less UTC
        static DateTime last = DateTime.UtcNow;

        static readonly byte[] pec = new byte[62 * 40], learning = new byte[62 * 40];
        static DateTime pecStart;
        static bool recording, askSave;
        static int pecBlock;

        // What YS<letter> sets and YG<letter> reads ("l" is the site: latitude, longitude west, in degrees).
        static readonly Dictionary<char, string> settings = new Dictionary<char, string>
        {
            ['r'] = "0720,0720", ['m'] = "0360,0360", ['e'] = "0200,0200", ['M'] = "1,1", ['t'] = "0700,0700",
            ['g'] = "1200,1200", ['s'] = "0300,0300", ['H'] = "250,250", ['A'] = "0004,0004", ['B'] = "0008,0008",
            ['C'] = "0040,0040", ['D'] = "0400,0400", ['p'] = "4,4", ['E'] = "6000,5000", ['W'] = "02,02", ['P'] = "0,0",
            ['a'] = "1,1", ['Q'] = "1,1", ['R'] = "0,0", ['b'] = "2:30", ['X'] = "*00:00:00*", ['l'] = "+51.48,+000.12",
        };

        static double Latitude => double.Parse(settings['l'].Split(',')[0], Inv);
        static double LongitudeWest => double.Parse(settings['l'].Split(',')[1], Inv);
        static DateTime Clock => DateTime.UtcNow + clockOffset;

        static double Lst => Sky.Lst(Clock, -LongitudeWest);

        // Brings the mount up to now: a goto or park runs on, guide moves nudge it, and with tracking off the
        // sky turns past it (its right ascension grows with the sidereal time).
        static void Update()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (slewing)
            {
                double dRa = Mod(goalRa - ra + 12, 24) - 12;          // the short way round, in hours
                ra = Mod(ra + Toward(0, dRa * 15, SlewSpeed * dt) / 15, 24);
                dec = Toward(dec, goalDec, SlewSpeed * dt);
                if (Math.Abs(Mod(goalRa - ra + 12, 24) - 12) < 1e-9 && dec == goalDec)
                {
                    slewing = false;
                    if (parking) { parking = false; parked = true; tracking = 0; }
                }
            }
            else
            {
                dec += ((moving.Contains('n') ? 1 : 0) - (moving.Contains('s') ? 1 : 0)) * GuideSpeed * dt;
                ra = Mod(ra + ((moving.Contains('e') ? 1 : 0) - (moving.Contains('w') ? 1 : 0)) * GuideSpeed * dt / 15, 24);
            }
            if (tracking == 0) ra = Mod(ra + dt * 1.00273790935 / 3600, 24);
            if (recording && (now - pecStart).TotalSeconds >= PecSeconds) { recording = false; askSave = true; }
        }

        static int PecCounter => (int)(Math.Min((DateTime.UtcNow - pecStart).TotalSeconds, PecSeconds) * 10);

        static string Dms(double deg, int width, bool signed, bool seconds)
        {
            long s = (long)Math.Round(Math.Abs(deg) * 3600);
            return (deg < 0 ? "-" : signed ? "+" : "") + (s / 3600).ToString(new string('0', width)) + "*" + (s / 60 % 60).ToString("00")
                + (seconds ? ":" + (s % 60).ToString("00") : "");
        }

        static string Ra => longFormat ? Hms(ra, true) : Hms(ra, true).Substring(0, 5) + "." + (long)(Mod(ra * 60, 1) * 10);
        static string Dec => Dms(dec, 2, true, longFormat);

        // The handset's two lines of 16 characters.
        static string Display =>
            (askSave ? "Save PEC data?" : recording ? "PEC recording " + PecCounter : parking ? "Parking ..." : parked ? "Parked"
            : "RA  " + Hms(ra, true) + "    DE" + Dms(dec, 2, true, true)).PadRight(32);

        static string Answer(string cmd)
        {
            Update();
            Match m;
            switch (cmd)
            {
                case "GR": return Ra + "#";
                case "GD": return Dec + "#";
                case "GA": return Dms(Horizon(Lst - ra, dec, Latitude).alt, 2, true, true) + "#";
                case "GZ": return Dms(Horizon(Lst - ra, dec, Latitude).az, 3, false, true) + "#";
                case "GS": return Hms(Lst, true) + "#";
                case "Gt": return Dms(Latitude, 2, true, false) + "#";
                case "Gg": return Dms(Mod(LongitudeWest, 360), 3, false, false) + "#";
                case "GC": return Clock.ToString("MM/dd/yy", Inv) + "#";
                case "GL": return Clock.ToString("HH:mm:ss", Inv) + "#";
                case "U": longFormat = !longFormat; return null;
                case "Q": slewing = parking = false; moving.Clear(); return null;
                case "RG": return null;                                   // the guide speed is the only move speed
                case "CM": ra = targetRa; dec = targetDec; return "Coordinates matched#";
                case "MS":
                    if (Horizon(Lst - targetRa, targetDec, Latitude).alt < 0) return "1Object below horizon#";
                    goalRa = targetRa; goalDec = targetDec; slewing = true; parked = false;
                    return "0#";
                case "YGi": return (slewing ? "1" : "0") + "#";
                case "YGj": return (parking ? "1" : "0") + "#";
                case "YGk": return (parked ? "1" : "0") + "#";
                case "YGh": return "1#";
                case "YH":
                    if (parked || recording || askSave) return "0#";          // nor while the handset is in the PEC menu
                    goalRa = ra; goalDec = 90; slewing = parking = true;     // the park position: at the pole
                    return "1#";
                case "YL":
                    if (!parked) return "0#";
                    parked = false; tracking = 1;
                    return "1#";
                case "YGS": return tracking + "," + tracking + "#";
                case "YGd": return Display + "#";
                case "YV": return "PULSAR V2.70#";
                case "YGM": return settings['M'].Split(',')[0] + "#";
                case "YPL": Array.Clear(learning, 0, learning.Length); return null;
                case "YPR": recording = true; askSave = false; pecStart = DateTime.UtcNow; return null;
                case "YPT": recording = askSave = false; return null;
                case "YPS": Array.Copy(learning, pec, pec.Length); askSave = false; return null;
                case "YPG": return PecCounter + "#";
                case "YPD": pecBlock = 0; return "1";
                case "YSd\x1B": recording = askSave = false; return null;  // the handset's menu, one level up
            }
            if ((m = Regex.Match(cmd, @"^Sr ?(\d\d):(\d\d)(?::(\d\d)|\.(\d))$")).Success)
            {
                double h = int.Parse(m.Groups[1].Value) + int.Parse(m.Groups[2].Value) / 60.0
                    + (m.Groups[3].Success ? int.Parse(m.Groups[3].Value) / 3600.0 : int.Parse(m.Groups[4].Value) / 600.0);
                if (h >= 24) return "0";
                targetRa = h;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^Sd ?([+-])(\d\d)\*(\d\d)(?::(\d\d)|\.\d)?$")).Success)
            {
                double d = int.Parse(m.Groups[2].Value) + int.Parse(m.Groups[3].Value) / 60.0 + (m.Groups[4].Success ? int.Parse(m.Groups[4].Value) / 3600.0 : 0);
                if (d > 90) return "0";
                targetDec = m.Groups[1].Value == "-" ? -d : d;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^SL ?(\d\d:\d\d:\d\d)$")).Success)
            {
                clockOffset = Clock.Date + TimeSpan.Parse(m.Groups[1].Value, Inv) - DateTime.UtcNow;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^M([nsew])$")).Success)
            {
                moving.Add(m.Groups[1].Value[0]);
                if (recording && "ew".Contains(m.Groups[1].Value)) learning[PecCounter * pec.Length / (int)(PecSeconds * 10 + 1)] = (byte)(m.Groups[1].Value == "e" ? 1 : 255);
                return null;
            }
            if ((m = Regex.Match(cmd, @"^Q([nsew])$")).Success) { moving.Remove(m.Groups[1].Value[0]); return null; }
            if ((m = Regex.Match(cmd, @"^YSS([0-6]),[01]$")).Success) { tracking = parked ? 0 : int.Parse(m.Groups[1].Value); return null; }
            if ((m = Regex.Match(cmd, @"^YSl([+-]\d+\.\d+),([+-]\d+\.\d+)$")).Success) { settings['l'] = m.Groups[1].Value + "," + m.Groups[2].Value; return "1"; }
            if ((m = Regex.Match(cmd, @"^YS([A-Za-z])(.+)$")).Success && settings.ContainsKey(m.Groups[1].Value[0]))
            {
                settings[m.Groups[1].Value[0]] = m.Groups[1].Value == "b" ? m.Groups[2].Value.Replace(',', ':') : m.Groups[2].Value;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^YG([A-Za-z])$")).Success && settings.ContainsKey(m.Groups[1].Value[0])) return settings[m.Groups[1].Value[0]] + "#";
            return "#";
        }

        public static void Run(string[] args)
        {
            if (args.Length > 0) clockOffset = DateTime.ParseExact(args[0], "MM/dd/yy", Inv) + DateTime.UtcNow.TimeOfDay - DateTime.UtcNow;
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            StringBuilder frame = null;                 // inside "#:...#" (or ":...#")
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                byte[] reply;
                if (frame == null)
                {
                    if (b == '#' || b == ':') frame = new StringBuilder();
                    if (b != 'o') continue;
                    reply = pec.Skip(pecBlock * 40).Take(40).ToArray();
                    pecBlock = (pecBlock + 1) % 62;
                    Console.Error.WriteLine("<- o  -> block");
                }
                else
                {
                    if (b == ':' && frame.Length == 0) continue;
                    if (b != '#') { frame.Append((char)b); continue; }
                    string command = frame.ToString(), answer = Answer(command);
                    frame = null;
                    Console.Error.WriteLine("<- " + command + (answer == null ? "" : "  -> " + answer));
                    if (answer == null) continue;
                    reply = Encoding.ASCII.GetBytes(answer);
                }
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }
    }
}
