// Stand-in for the LittleFoot telescope controller with its focuser ports (not the hardware): answers the
// serial commands of the ASCOM.LittleFootClassic drivers (021) from a small state: where the mount points
// (moving towards a goto target or the park position at the slew speed, nudged by guide pulses), whether it is
// synced, tracking and its rate, the side of the pier, the park position, the site, the clock (local time and
// zone; sidereal time, altitude and azimuth computed from them), the rates of the hand box, the steps of the
// telescope-port focuser and, on a Photo controller, a RoboFocuser (position, limit, backlash, motor, relays).
// Framing: a telescope command ends at '#' (a '#' before it only separates); one that starts with '<' or '>'
// and has no ':' ends at its first letter (">G", "<-G", "#>-9595Y", "#<D#"). A RoboFocuser frame is 'F', seven
// characters and a checksum (the sum of the eight, mod 256); a frame with a wrong sum is dropped.
// Replies: queries end with '#'; "#0:VX#" answers 13 characters: an identity (6), the rates (2x plus 1, the
// others plus 7: four on a Universal, five on a Photo controller), the status (64 plus bits: 1 RA and 4 Dec axis
// at rest, 2 RA and 8 Dec not synced, 32 pier west) and the tracking rate (0 sidereal, 1 solar, 2 lunar, 255
// off), then '#' on a Universal. Moves, syncs, sets and the park answer nothing: the driver reads no answer
// to them. A RoboFocuser query ("000000") answers a 9-character frame; a goto "FG0nnnnn" streams 'O' or 'I'
// for each step out or in, then the position frame "FD0nnnnn"; "FG000000" asks for the position.
//   socat pty,raw,echo=0,link=/dev/ttyUSB21 EXEC:"mono bin/Devices.exe littlefoot photo"      (COM port 22)
// Argument: the controller, universal (the basic firmware, default) or photo (the enhanced one, RoboFocuser).
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using static Devices.Sky;

namespace Devices
{
    [Device("littlefoot")]
    static class LittleFoot
    {
        const double SlewSpeed = 4.0;               // degrees a second, on each axis
        const double GuideSpeed = 7.5 / 3600;       // degrees a second: half the sidereal rate
        const int FocuserStepMs = 10;               // one RoboFocuser step
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        static readonly object sync = new object();
        static Stream output;

        static bool photo, synced, slewing, pierWest, longFormat;
        static double ha = -6, dec = 90, goalHa, goalDec;        // hour angle (hours), degrees: parked at the pole
        static double parkHa = -6, parkDec = 90, targetRa, targetDec;
        static int trackingRate = 255;                           // 0 sidereal, 1 solar, 2 lunar, 255 off
        static double latitude = 48.1, longitude = 11.6;         // degrees, east positive
        static int zone = 1;                                     // local time less UTC, hours
        static TimeSpan clockOffset;                             // controller's UTC less this computer's
        static readonly int[] rates = { 2, 4, 7, 10, 3 };        // 2x, 8x, 16x, goto, backlash: list indexes
        static int portFocuserSteps;                             // "#:F-#" less "#:F+#"
        static int roboPosition = 1800, roboMax = 3600, roboBacklash = 20, roboGoal;
        static string motor = "\x64\x0C\x04", relays = "1111";
        static volatile bool roboMoving;
        static DateTime last = DateTime.UtcNow;

        static DateTime Utc => DateTime.UtcNow + clockOffset;

        static double Lst => Sky.Lst(Utc, longitude);

        static double Ra => Mod(Lst - ha, 24);

        // How fast the hour angle turns, in parts of the sidereal rate: solar and lunar tracking lag the stars.
        static double TrackFactor => trackingRate == 0 ? 1 : trackingRate == 1 ? 0.99727 : trackingRate == 2 ? 0.9661 : 0;

        // Brings the mount up to now: a move runs on; tracking holds the right ascension (at its rate), a
        // mount at rest keeps its hour angle.
        static void Update()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds, turn = dt * 1.00273790935 / 3600 * TrackFactor;
            last = now;
            ha = Mod(ha + turn + 12, 24) - 12;
            if (!slewing) return;
            goalHa += turn;
            ha = Toward(ha, goalHa, SlewSpeed * dt / 15);
            dec = Toward(dec, goalDec, SlewSpeed * dt);
            if (ha == goalHa && dec == goalDec) slewing = false;
        }

        static void MoveTo(double toHa, double toDec)
        {
            goalHa = Mod(toHa + 12, 24) - 12;
            goalDec = toDec;
            slewing = true;
        }

        static string Status()
        {
            Update();
            int bits = 64 + (synced ? 0 : 2 | 8) + (pierWest ? 32 : 0);
            if (!slewing || goalHa == ha) bits |= 1;
            if (!slewing || goalDec == dec) bits |= 4;
            var s = new StringBuilder(photo ? "LFP2.4" : "LFU1.3");
            s.Append((char)(rates[0] + 1));
            for (int i = 1; i < (photo ? 5 : 4); i++) s.Append((char)(rates[i] + 7));
            s.Append((char)bits).Append((char)trackingRate);
            return photo ? s.ToString() : s.Append('#').ToString();
        }

        static string Answer(string cmd)
        {
            Update();
            DateTime local = Utc.AddHours(zone);
            switch (cmd)
            {
                case "0:VX": return Status();
                case ":GR": return Hms(Ra, longFormat) + "#";
                case ":GD": return Dms(dec, 2, true, longFormat) + "#";
                case ":GA": return Dms(Horizon(ha, dec, latitude).alt, 2, true, longFormat) + "#";
                case ":GZ": return Dms(Horizon(ha, dec, latitude).az, 3, false, longFormat) + "#";
                case ":GS": return Hms(Lst, true) + "#";
                case ":Gt": return Dms(latitude, 2, true, false) + "#";
                case ":Gg": return Dms(longitude, 3, true, false) + "#";
                case ">:GC": return local.ToString("MM/dd/yyyy", Inv) + "#";
                case ":GL": return local.ToString("HH:mm:ss", Inv) + "#";
                case ":GG": return zone.ToString("+00;-00", Inv) + "#";
                case ":U": longFormat = !longFormat; return null;
                case "-:U": longFormat = false; return null;
                case ":Q": slewing = false; return null;
                case ":MS": if (synced) MoveTo(Lst - targetRa, targetDec); return null;
                case ":CM": ha = Mod(Lst - targetRa + 12, 24) - 12; dec = targetDec; synced = true; slewing = false; return null;
                case "S": MoveTo(parkHa, parkDec); trackingRate = 255; return null;                // park
                case ":hP": if (synced) MoveTo(parkHa, parkDec); trackingRate = 255; return null;
                case ":hS": parkHa = ha; parkDec = dec; return null;
                case ":hF": ha = parkHa; dec = parkDec; synced = true; slewing = false; return null;  // at the park position
                case "->S": trackingRate = 0; return null;
                case "<D": case "<X": pierWest = false; return null;
                case ">D": case ">X": pierWest = true; return null;
                case ":F-": portFocuserSteps++; return null;
                case ":F+": portFocuserSteps--; return null;
                case ":FQ": Console.Error.WriteLine("   port focuser at step " + portFocuserSteps); return null;
                case ">G": rates[0] = 0; return null;
                case "<-G": rates[0] = 1; return null;
                case "<G": rates[0] = 2; return null;
            }
            Match m;
            if ((m = Regex.Match(cmd, @"^(-1|[012])T$")).Success) { trackingRate = m.Groups[1].Value == "-1" ? 255 : int.Parse(m.Groups[1].Value); return null; }
            if ((m = Regex.Match(cmd, @"^(\d+):Ss([0-3])$")).Success) { rates[int.Parse(m.Groups[2].Value) + 1] = int.Parse(m.Groups[1].Value); return null; }
            if ((m = Regex.Match(cmd, @"^:Mg([nsew])(\d+)$")).Success)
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
            if ((m = Regex.Match(cmd, @"^:SG([+-]\d+)$")).Success) { zone = int.Parse(m.Groups[1].Value, Inv); return null; }
            if ((m = Regex.Match(cmd, @"^>:SC(\d\d)/(\d\d)/(\d{4})$")).Success || (m = Regex.Match(cmd, @"^:SL(\d\d):(\d\d):(\d\d)$")).Success)
            {
                DateTime was = Utc.AddHours(zone), set = cmd.StartsWith(">")
                    ? new DateTime(int.Parse(m.Groups[3].Value), int.Parse(m.Groups[1].Value), int.Parse(m.Groups[2].Value)) + was.TimeOfDay
                    : was.Date + new TimeSpan(int.Parse(m.Groups[1].Value), int.Parse(m.Groups[2].Value), int.Parse(m.Groups[3].Value));
                clockOffset += set - was;
                return null;
            }
            if ((m = Regex.Match(cmd, @"^:S([rdtg])\s*(.+)$")).Success)
            {
                double v = Sexagesimal(m.Groups[2].Value);
                switch (m.Groups[1].Value)
                {
                    case "r": if (v < 24) targetRa = v; break;
                    case "d": if (Math.Abs(v) <= 90) targetDec = v; break;
                    case "t": if (Math.Abs(v) <= 90) latitude = v; break;
                    case "g": if (Math.Abs(v) <= 180) longitude = v; break;
                }
            }
            return null;
        }

        static string Frame(string text)
        {
            int sum = 0;
            foreach (char c in text) sum += c;
            return text + (char)(sum % 256);
        }

        static string PositionFrame => Frame("FD" + roboPosition.ToString("000000"));

        // A RoboFocuser frame: "000000" asks, anything else sets.
        static string Focus(string cmd)
        {
            string op = cmd.Substring(0, 2), value = cmd.Substring(2);
            bool ask = value == "000000";
            switch (op)
            {
                case "FG":
                    if (ask) return PositionFrame;
                    if (roboMoving) return null;
                    roboGoal = Math.Max(0, Math.Min(roboMax, int.Parse(value)));
                    roboMoving = true;
                    new Thread(RoboMove) { IsBackground = true }.Start();
                    return null;
                case "FV": roboMoving = false; return null;
                case "FS": if (ask) return PositionFrame; roboPosition = int.Parse(value); return null;
                case "FL": if (ask) return Frame("FL" + roboMax.ToString("000000")); roboMax = int.Parse(value); return null;
                case "FB":
                    if (ask) return Frame("FB" + (roboBacklash < 0 ? "2" : "1") + Math.Abs(roboBacklash).ToString("00000"));
                    roboBacklash = int.Parse(value.Substring(1)) * (value[0] == '2' ? -1 : 1);
                    return null;
                case "FC": if (ask) return Frame("FC" + motor + "000"); motor = value.Substring(0, 3); return null;
                case "FP": if (ask) return Frame("FP00" + relays); relays = value.Substring(2); return null;
            }
            return null;
        }

        // Steps towards the goal, one character a step, until it is there or FV stops it.
        static void RoboMove()
        {
            while (roboMoving && roboPosition != roboGoal)
            {
                Thread.Sleep(FocuserStepMs);
                int step = roboGoal > roboPosition ? 1 : -1;
                roboPosition += step;
                Write(step > 0 ? "O" : "I");
            }
            roboMoving = false;
            Write(PositionFrame);
        }

        static void Write(string text)
        {
            byte[] bytes = Latin1.GetBytes(text);
            lock (sync) { output.Write(bytes, 0, bytes.Length); output.Flush(); }
        }

        public static void Run(string[] args)
        {
            photo = args.Length > 0 && args[0] == "photo";
            Stream input = Console.OpenStandardInput();
            output = Console.OpenStandardOutput();
            var token = new StringBuilder();
            bool focus = false;
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                char c = (char)b;
                if (token.Length == 0 && c == 'F') focus = true;
                if (focus)
                {
                    token.Append(c);
                    if (token.Length < 9) continue;
                    string frame = token.ToString(), reply = null;
                    token.Clear();
                    focus = false;
                    bool good = Frame(frame.Substring(0, 8)) == frame;
                    if (good && photo) lock (sync) reply = Focus(frame.Substring(0, 8));
                    Console.Error.WriteLine("<- " + frame.Substring(0, 8) + (good ? "" : "  (bad checksum)") + (reply == null ? "" : "  -> " + reply.Substring(0, 8)));
                    if (reply != null) Write(reply);
                    continue;
                }
                string t = token.ToString();
                bool ends = c == '#' || (char.IsLetter(c) && t.Length > 0 && (t[0] == '<' || t[0] == '>') && !t.Contains(":"));
                if (c != '#') token.Append(c);
                if (!ends) continue;
                string command = token.ToString(), answer;
                token.Clear();
                if (command.Length == 0) continue;
                lock (sync) answer = Answer(command);
                Console.Error.WriteLine("<- " + command + (answer == null ? "" : "  -> " + answer));
                if (answer != null) Write(answer);
            }
        }
    }
}
