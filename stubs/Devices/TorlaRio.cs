// Stand-in for the ZALDETIA mount (AM5) of the TorlaRio server, 076 (not the hardware): answers its ":...#" commands
// from a small state: where the mount points (slewing to a goto target, home or park at the slew speed, moved on an
// axis at the chosen rate, nudged by guide pulses, drifting while it does not track), tracking and its rate, the
// site, the clock (local time, time zone, daylight saving; sidereal time, altitude and azimuth computed from them)
// and the settings the advanced window edits. A query gets its value and "#", a setting a bare "1", a goto "0#" or
// "e3#" (target below the horizon) / "e13#" (outside the altitude limits), a sync (":SMMC", or ":CM#" to the target)
// "N/A#"; moves get no answer.
// A firmware upload (":UP#", then ":WF<length>#", or ":HCUP<length>#" / ":WEBUP<length>#" for the hand controller)
// is followed by that many raw bytes; the version in an ESP32 app image's header becomes the new version, and over
// the network the mount then answers "OK".
//   socat pty,raw,echo=0,link=COM76 EXEC:"mono bin/Devices.exe torlario"     serial 9600, on standard input/output
//   mono bin/Devices.exe torlario [version] 127.0.0.1                           network, on <address>:4030
// Argument version: the firmware version ":GV#" gives, default 1.4.4.
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using static Devices.Sky;

namespace Devices
{
    [Device("torlario")]
    static class TorlaRio
    {
        const double SlewSpeed = 10.0;                  // degrees a second on each axis
        const double Sidereal = 15.041 / 3600;          // degrees a second
        static readonly double[] MoveRates = { 0.5, 1, 2, 4, 8, 20, 60, 720, 1440 };   // ":R1#" to ":R9#", times sidereal
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly object sync = new object();

        static string version = "1.4.4", handleVersion = "2.1";
        static double ra = 6, dec = 30, goalRa, goalDec, goalHa, targetRa, targetDec;   // hours, degrees
        static bool slewing, goalByHa, homing, atHome, tracking, equatorial = true, dst, beep = true, altLimits;
        static int moveRa, moveDec, trackRate, maxRate = 1440, upperLimit = 85, lowerLimit = 10;
        static double moveSpeed = 60, guideRate = 0.5;  // times sidereal
        static double latitude = 52.5, lonWest = -13.4;  // degrees; the mount counts longitude positive to the west
        static string timeZone = "+00:00", meridian = "00+00";
        static TimeSpan localOffset;                    // the mount's local time minus UTC now
        static DateTime last = DateTime.UtcNow;

        static DateTime Local => DateTime.UtcNow + localOffset;

        // UTC = local time + time zone (the mount's sign: "-08:00" for UTC+8), less the daylight saving hour.
        static DateTime Utc => Local.AddHours(Hours(timeZone) - (dst ? 1 : 0));

        static double Lst => Sky.Lst(Utc, -lonWest);

        static double Rad(double deg) => deg * Math.PI / 180;

        static double Hours(string text)
        {
            Match m = Regex.Match(text, @"([+-]?)(\d+)(?::(\d+))?");
            return (m.Groups[1].Value == "-" ? -1 : 1) * (int.Parse(m.Groups[2].Value) + (m.Groups[3].Success ? int.Parse(m.Groups[3].Value) / 60.0 : 0));
        }

        // "sDD*MM:SS" (or DD:MM:SS, HH:MM:SS) to a number.
        static double Dms(string text)
        {
            Match m = Regex.Match(text, @"([+-]?)(\d+)[*:°](\d+):(\d+)");
            return (m.Groups[1].Value == "-" ? -1 : 1) * (int.Parse(m.Groups[2].Value) + int.Parse(m.Groups[3].Value) / 60.0 + int.Parse(m.Groups[4].Value) / 3600.0);
        }

        // A sign ("+"/"-" or none), the degrees or hours with this many digits, and the separator before the minutes.
        // A value that rounds to zero has the sign "-", as at the mount's park position.
        static string Format(double value, string sign, int digits, string separator)
        {
            long seconds = (long)Math.Round(Math.Abs(value) * 3600);
            string s = sign == "" ? "" : Math.Round(value * 3600) > 0 ? "+" : "-";
            return s + (seconds / 3600).ToString(new string('0', digits)) + separator + (seconds / 60 % 60).ToString("00") + ":" + (seconds % 60).ToString("00");
        }

        // Altitude and azimuth (degrees) of a place in the sky at this hour angle (hours).
        static void AltAz(double ha, double d, out double alt, out double az)
        {
            double h = Rad(ha * 15), de = Rad(d), la = Rad(latitude);
            alt = Math.Asin(Math.Sin(la) * Math.Sin(de) + Math.Cos(la) * Math.Cos(de) * Math.Cos(h)) * 180 / Math.PI;
            az = Mod(Math.Atan2(-Math.Cos(de) * Math.Sin(h), Math.Sin(de) * Math.Cos(la) - Math.Cos(de) * Math.Cos(h) * Math.Sin(la)) * 180 / Math.PI, 360);
        }

        // Brings the position up to now.
        static void Advance()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            double rate = !tracking ? 0 : trackRate == 1 ? 0.9661 : trackRate == 2 ? 0.99727 : 1;
            ra = Mod(ra + (1 - rate) * Sidereal * dt / 15, 24);
            if (slewing)
            {
                if (goalByHa) goalRa = Mod(Lst - goalHa, 24);
                double dRa = Mod(goalRa - ra + 12, 24) - 12, dDec = goalDec - dec, step = SlewSpeed * dt;
                ra = Mod(ra + Math.Sign(dRa) * Math.Min(Math.Abs(dRa), step / 15), 24);
                dec += Math.Sign(dDec) * Math.Min(Math.Abs(dDec), step);
                if (Math.Abs(dRa) * 15 <= step && Math.Abs(dDec) <= step)
                {
                    slewing = false;
                    atHome = homing;
                }
            }
            ra = Mod(ra + moveRa * moveSpeed * Sidereal * dt / 15, 24);
            dec = Math.Max(-90, Math.Min(90, dec + moveDec * moveSpeed * Sidereal * dt));
        }

        // Starts a goto to this place; the answer says why not, if it can't be reached.
        static string Goto(double r, double d)
        {
            AltAz(Lst - r, d, out double alt, out double az);
            if (alt < 0) return "e3#";
            if (altLimits && (alt < lowerLimit || alt > upperLimit)) return "e13#";
            goalRa = r; goalDec = d;
            slewing = tracking = true;
            goalByHa = homing = atHome = false;
            return "0#";
        }

        // Slews to a place fixed to the mount (hour angle, declination) and stops tracking there.
        static void GoToPose(double ha, double d, bool home)
        {
            goalHa = ha; goalDec = d;
            slewing = goalByHa = true;
            homing = home;
            tracking = atHome = false;
            moveRa = moveDec = 0;
        }

        // The answer to one command (its '#' included); null: none.
        static string Answer(string command)
        {
            Advance();
            Match m;
            if ((m = Regex.Match(command, @"^:(WF|HCUP|WEBUP)(\d+)#")).Success) return null;   // the image follows
            if ((m = Regex.Match(command, @"^:R([1-9])#")).Success) { moveSpeed = MoveRates[int.Parse(m.Groups[1].Value) - 1]; return null; }
            if ((m = Regex.Match(command, @"^:Mg([nsew])(\d{4})#")).Success)
            {
                double pulse = guideRate * Sidereal * int.Parse(m.Groups[2].Value) / 1000;
                char c = m.Groups[1].Value[0];
                if (c == 'n' || c == 's') dec += c == 'n' ? pulse : -pulse; else ra = Mod(ra + (c == 'e' ? pulse : -pulse) / 15, 24);
                atHome = false;
                return null;
            }
            if ((m = Regex.Match(command, @"^:SMeq(.+)&(.+)#")).Success) return Goto(Dms(m.Groups[1].Value), Dms(m.Groups[2].Value));
            if ((m = Regex.Match(command, @"^:SMMC(.+)&(.+)#")).Success) { ra = Dms(m.Groups[1].Value); dec = Dms(m.Groups[2].Value); return "N/A#"; }
            if ((m = Regex.Match(command, @"^:SMGE(.+)&(.+)#")).Success) { latitude = Dms(m.Groups[1].Value); lonWest = Dms(m.Groups[2].Value); return "1"; }
            string arg = command.Length > 4 ? command.Substring(3, command.Length - 4) : "";
            switch (command)
            {
                case ":GV#": return version + "#";
                case ":GVE#": return handleVersion + "#";
                case ":GVP#": return "AM5#";
                case ":GMA#": return "TR0000000076#";
                case ":GP08#": return "0#";
                case ":GU#":
                    return (slewing || moveRa != 0 || moveDec != 0 ? "" : "N") + (tracking ? "" : "n") + (atHome ? "H" : "") + (equatorial ? "G" : "Z") + "0#";
                case ":GAT#": return tracking ? "1#" : "0#";
                case ":GR#": return Format(ra, "", 2, ":") + "#";
                case ":GD#": return Format(dec, "+", 2, "*") + "#";
                case ":GFR1#": case ":GFD1#": return "1";
                case ":GZ#": case ":GA#":
                    AltAz(Lst - ra, dec, out double alt, out double az);
                    return command == ":GA#" ? Format(alt, "+", 2, "*") + "#" : Format(az, "", 3, "*") + "#";
                case ":GS#": return Format(Lst, "", 2, ":") + "#";
                case ":Gm#": return Mod(Lst - ra, 24) < 12 ? "E#" : "W#";
                case ":GC#": return Local.ToString("MM/dd/yy", Inv) + "#";
                case ":GL#": return Local.ToString("HH:mm:ss", Inv) + "#";
                case ":GG#": return timeZone + "#";
                case ":GH#": return dst ? "1#" : "0#";
                case ":Gt#": return Format(latitude, "+", 2, "*") + "#";
                case ":Gg#": return Format(lonWest, "+", 3, "*") + "#";
                case ":GT#": return trackRate + "#";
                case ":Ggr#": return guideRate.ToString("0.00", Inv) + "#";
                case ":GRl#": return maxRate + "#";
                case ":GBu#": return beep ? "1#" : "0#";
                case ":GTa#": return meridian + "#";
                case ":GLC#": return altLimits ? "1#" : "0#";
                case ":GLH#": return upperLimit + "#";
                case ":GLL#": return lowerLimit + "#";
                case ":Xb#": return "2000#";                 // 12.0 V
                case ":MS#": return Goto(targetRa, targetDec);
                case ":CM#": ra = targetRa; dec = targetDec; return "N/A#";
                case ":Te#": case ":Td#": tracking = command == ":Te#"; atHome = false; return "1";
                case ":TQ#": trackRate = 0; return null;
                case ":TL#": trackRate = 1; return null;
                case ":TS#": trackRate = 2; return null;
                case ":AP#": case ":AA#": equatorial = command == ":AP#"; return null;
                case ":hC#": GoToPose(0, latitude < 0 ? -90 : 90, true); return null;
                case ":hP#": GoToPose(6, 0, false); return null;   // level, towards the west
                case ":Q#": slewing = false; moveRa = moveDec = 0; return null;
                case ":Me#": case ":Mw#": moveRa = command == ":Me#" ? 1 : -1; atHome = false; return null;
                case ":Mn#": case ":Ms#": moveDec = command == ":Mn#" ? 1 : -1; atHome = false; return null;
                case ":Qe#": case ":Qw#": moveRa = 0; return null;
                case ":Qn#": case ":Qs#": moveDec = 0; return null;
                case ":NSC#": return "1";
                case ":SLE#": case ":SLD#": altLimits = command == ":SLE#"; return "1";
                case ":UP#": case ":OK#": return null;
            }
            switch (command.Substring(0, Math.Min(3, command.Length)))
            {
                case ":SC":
                    if (!DateTime.TryParseExact(arg, "MM/dd/yy", Inv, DateTimeStyles.None, out DateTime date)) return "0";
                    localOffset = date + Local.TimeOfDay - DateTime.UtcNow;
                    return "1";
                case ":SL":
                    if (command.StartsWith(":SLH") || command.StartsWith(":SLL"))
                    {
                        int angle = int.Parse(command.Substring(4, command.Length - 5));
                        if (command[3] == 'H') upperLimit = angle; else lowerLimit = angle;
                        return "1";
                    }
                    if (!TimeSpan.TryParseExact(arg, @"hh\:mm\:ss", Inv, out TimeSpan time)) return "0";
                    localOffset = Local.Date + time - DateTime.UtcNow;
                    return "1";
                case ":SG": timeZone = arg.Contains(":") ? arg : arg + ":00"; return "1";
                case ":SH": dst = arg == "1"; return "1";
                case ":St": latitude = Dms(arg); return "1";
                case ":Sg": lonWest = Dms(arg); return "1";
                case ":Sr": targetRa = Dms(arg); return "1";
                case ":Sd": targetDec = Dms(arg); return "1";
                case ":ST":
                    if (command.StartsWith(":STa")) { meridian = command.Substring(4, command.Length - 5); return "1"; }
                    return "1";                              // ":STR<rate>#": a custom tracking rate
                case ":Rv": moveSpeed = double.Parse(arg, Inv); return null;
                case ":Rg": guideRate = double.Parse(arg, Inv); return null;
                case ":SR": maxRate = int.Parse(command.Substring(4, command.Length - 5)); return "1";
                case ":SB": beep = command.Substring(4, 1) == "1"; return "1";
            }
            return null;
        }

        // Serves one link: commands up to '#' (a newline before one is dropped), and after an upload command the image.
        static void Serve(Stream input, Action<string> write, bool network)
        {
            var command = new StringBuilder();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                if (command.Length == 0 && (b == '\n' || b == '\r')) continue;
                command.Append((char)b);
                if (b != '#') continue;
                string text = command.ToString(), reply;
                command.Clear();
                Match upload = Regex.Match(text, @"^:(WF|HCUP|WEBUP)(\d+)#");
                lock (sync) reply = Answer(text);
                Console.Error.WriteLine("<- " + text + (reply == null ? "" : "  -> " + reply));
                if (reply != null) write(reply);
                if (!upload.Success) continue;
                byte[] image = new byte[int.Parse(upload.Groups[2].Value)];
                for (int n = 0, got; n < image.Length; n += got)
                    if ((got = input.Read(image, n, image.Length - n)) <= 0) return;
                // ESP32 app image: magic 0xE9, the app description's version at offset 48.
                string imageVersion = image.Length >= 80 && image[0] == 0xE9 ? Encoding.ASCII.GetString(image, 48, 32).TrimEnd('\0') : "";
                lock (sync)
                    if (imageVersion != "") { if (upload.Groups[1].Value == "WF") version = imageVersion; else handleVersion = imageVersion; }
                Console.Error.WriteLine("<- firmware image, " + image.Length + " bytes" + (imageVersion == "" ? "" : ", version " + imageVersion));
                if (network) write("OK");
            }
        }

        public static void Run(string[] args)
        {
            if (args.Length > 0) version = args[0];
            if (args.Length < 2)
            {
                Stream output = Console.OpenStandardOutput();
                Serve(Console.OpenStandardInput(), reply => { byte[] bytes = Encoding.ASCII.GetBytes(reply); output.Write(bytes, 0, bytes.Length); output.Flush(); }, false);
                return;
            }
            var listener = new TcpListener(IPAddress.Parse(args[1]), 4030);
            listener.Start();
            Console.Error.WriteLine("torlario mount on " + args[1] + ":4030, firmware " + version);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() =>
                {
                    using (client)
                    using (NetworkStream stream = client.GetStream())
                        try { Serve(stream, reply => { byte[] bytes = Encoding.ASCII.GetBytes(reply); stream.Write(bytes, 0, bytes.Length); }, true); }
                        catch (IOException) { }
                }) { IsBackground = true }.Start();
            }
        }
    }
}
