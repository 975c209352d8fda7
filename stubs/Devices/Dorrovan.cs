// Stand-in for the Dorrovan goto mount's hand controller (not the hardware): answers the binary serial commands
// of the ASCOM.Dorrovan Telescope and Focuser drivers (012/013/080) from a small state. Replies end in '#'.
// '?' no answer (the 5/8 controller answers it), 'E'/'e' RA/Dec (4 or 6 hex digits, a fraction of a turn),
// 'V' version, 'v' hand-controller model, 'm' mount model, 'J' aligned, 'L' goto under way, 'M' cancel goto,
// 'r'/'R' goto, 's'/'S' sync, 'b' goto axes, 'z' axes, 't'/'T' track mode, 'h'/'i' and 'H'/'I' time (zone in hours
// or quarter hours), 'w'/'W' site, 'l' sidereal time, 'p' pier side, 'g' pier side of a target, 'c'/'C' config
// items (1: meridian mode), 'x' hibernate (stores the axes, tracking off), 'y' wake up, 'o' goto the stored axes,
// 'Y' align here, 'K' echo, 'P' aux pass-through to the motors (16 RA/azm, 17 Dec/alt) and the focuser (18):
// positions, rates, index seek, PEC table, guide rates and pulses, focuser limits and moves.
// A German mount (the default model 23) takes its pier side at a goto; the axes are hour angle and declination.
//   socat pty,raw,echo=0,link=/tmp/ttyDorrovan EXEC:"mono bin/Devices.exe dorrovan [version] [model] [nofocuser] [ultima|ns58]"
// version: major.minor (default 5.28); model: the 'm' byte (default 23, a German mount; 9 a fork); nofocuser: the
// focuser's address answers zeros. ultima: the older controller, a command ends in CR and its reply starts with
// the command letter. ns58: the 5/8 controller, each command after a '?' that it answers '#'; 'E' gives two bytes
// each of RA and Dec, a goto ('R' and two bytes each) answers '@' once it is there.
// Dorrovan.sh runs a command where this stand-in is the only serial port, COM1 (the driver's port search).
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Globalization;

namespace Devices
{
    [Device("dorrovan")]
    static class Dorrovan
    {
        const double SlewRate = 20.0, Sidereal = 15.041 / 3600;       // deg/s
        static byte major = 5, minor = 28, model = 23, mode = 2, aligned = 1, wakeMode = 2, guideRa = 128, guideDec = 128;
        static double ra = 90.0, dec = 90.0, trackRate = Sidereal;   // degrees, deg/s
        static double? targetRa, targetDec, raAxis;                   // a goto; an RA axis rate set by the driver
        static double decRate, hcRa, hcDec, guideRaRate, guideDecRate;
        static DateTime guideRaEnd, guideDecEnd, indexAt = DateTime.MaxValue, recordEnd = DateTime.MinValue;
        static bool west, levelling, noFocuser, ultima, ns58;         // pier side; a find-home seek under way; protocol
        static double homeAxis1, homeAxis2 = 90.0;                    // where 'o' goes
        static int quarters, dst, meridian;                           // zone in quarter hours, DST hour
        static byte[] site = { 47, 30, 0, 0, 8, 30, 0, 0 };           // lat d m s S?, long d m s W?
        static TimeSpan clock = TimeSpan.Zero;                        // mount time less this computer's UTC
        static DateTime last = DateTime.UtcNow;
        static int focuser = 20000, focuserTarget = 20000;
        static readonly byte[] pec = Enumerable.Range(0, 88).Select(i => (byte)(128 + 40 * Math.Sin(i * Math.PI / 44))).ToArray();

        static DateTime Utc => DateTime.UtcNow + clock;
        static double Lst => Norm((18.697374558 + 24.06570982441908 * (Utc.ToOADate() + 2415018.5 - 2451545.0)) * 15.0 + Site(4));
        static double Site(int i) => (site[i] + site[i + 1] / 60.0 + site[i + 2] / 3600.0) * (site[i + 3] == 1 ? -1 : 1);
        static double Norm(double d) { d %= 360.0; return d < 0.0 ? d + 360.0 : d; }
        static double Wrap(double d) { d = Norm(d); return d > 180.0 ? d - 360.0 : d; }

        static void Advance()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (targetRa.HasValue)
            {
                double dRa = Wrap(targetRa.Value - ra), dDec = targetDec.Value - dec, step = SlewRate * dt;
                ra = Norm(ra + Math.Sign(dRa) * Math.Min(step, Math.Abs(dRa)));
                dec += Math.Sign(dDec) * Math.Min(step, Math.Abs(dDec));
                if (Math.Abs(dRa) <= step && Math.Abs(dDec) <= step) targetRa = targetDec = null;
            }
            else
            {
                double axis = (raAxis ?? (mode != 0 ? trackRate : 0.0)) + hcRa;
                ra = Norm(ra + (Sidereal - axis) * dt - guideRaRate * Within(guideRaEnd, now, dt));
                dec = Math.Max(-90.0, Math.Min(90.0, dec + (decRate + hcDec) * dt + guideDecRate * Within(guideDecEnd, now, dt)));
            }
            int move = (int)(10000 * dt) + 1;
            focuser += Math.Sign(focuserTarget - focuser) * Math.Min(move, Math.Abs(focuserTarget - focuser));
        }

        // The seconds of the last dt before a guide pulse's end.
        static double Within(DateTime end, DateTime now, double dt) => Math.Max(0.0, Math.Min(dt, dt - (now - end).TotalSeconds));

        // A goto; on a German mount the side of the pier that it ends on (west: looking east).
        static void Goto(double r, double d)
        {
            targetRa = Norm(r);
            targetDec = d;
            raAxis = null;
            decRate = hcRa = hcDec = 0.0;
            if (model != 9) west = Side(r);
        }

        static bool Side(double r)
        {
            double ha = Wrap(Lst - r);
            return Math.Abs(ha) < 90.0 && (meridian == 1 || meridian == 2) ? meridian == 2 : ha < 0.0;
        }

        static double Axis(int i) => i == 16 ? Norm(Lst - ra) : Norm(dec);

        static string Hex(double deg, int digits) => ((long)(Norm(deg) / 360.0 * Math.Pow(16, digits))).ToString("X" + digits);

        static double FromHex(byte[] c, int index, int digits) =>
            long.Parse(Encoding.ASCII.GetString(c, index, digits), NumberStyles.HexNumber) * 360.0 / Math.Pow(16, digits);

        static byte[] Bytes(long value, int count) => Enumerable.Range(0, count).Select(i => (byte)(value >> (8 * (count - 1 - i)))).ToArray();

        static byte[] Ascii(string s) => Encoding.ASCII.GetBytes(s);

        static byte[] Answer(byte[] c)
        {
            Advance();
            if (ns58)
                switch ((char)c[0])
                {
                    case '?': return new[] { (byte)'#' };
                    case 'E': return Bytes((long)(ra / 360.0 * 65536), 2).Concat(Bytes((long)(Norm(dec) / 360.0 * 65536), 2)).ToArray();
                    case 'R':
                        Goto((c[1] << 8 | c[2]) * 360.0 / 65536, Wrap((c[3] << 8 | c[4]) * 360.0 / 65536));
                        while (targetRa.HasValue) { System.Threading.Thread.Sleep(100); Advance(); }
                        return new[] { (byte)'@' };
                }
            switch ((char)c[0])
            {
                case '?': return null;
                case 'E': return Ascii(Hex(ra, 4) + "," + Hex(dec, 4) + "#");
                case 'e': return Ascii(Hex(ra, 6) + "00," + Hex(dec, 6) + "00#");
                case 'V': return new[] { major, minor, (byte)'#' };
                case 'v': return new byte[] { 0x11, (byte)'#' };
                case 'm': return new[] { model, (byte)'#' };
                case 'J': return new[] { aligned, (byte)'#' };
                case 'L': return Ascii(targetRa.HasValue ? "1#" : "0#");
                case 'M': targetRa = targetDec = null; break;
                case 'r': Goto(FromHex(c, 1, 6), Wrap(FromHex(c, 10, 6))); break;
                case 'R': Goto(FromHex(c, 1, 4), Wrap(FromHex(c, 6, 4))); break;
                case 's': ra = FromHex(c, 1, 6); dec = Wrap(FromHex(c, 10, 6)); break;
                case 'S': ra = FromHex(c, 1, 4); dec = Wrap(FromHex(c, 6, 4)); break;
                case 'b': Goto(Lst - FromHex(c, 1, 6), Wrap(FromHex(c, 10, 6))); break;
                case 'z': return Ascii(Hex(Axis(16), 6) + "00," + Hex(Axis(17), 6) + "00#");
                case 't': return new[] { mode, (byte)'#' };
                case 'T': mode = c[1]; raAxis = null; break;
                case 'h':
                case 'i':
                    DateTime local = Utc.AddHours(quarters / 4.0 + dst);
                    int zone = c[0] == 'i' ? quarters : quarters / 4;
                    return new byte[] { (byte)local.Hour, (byte)local.Minute, (byte)local.Second, (byte)local.Month, (byte)local.Day, (byte)(local.Year - 2000), (byte)zone, (byte)dst, (byte)'#' };
                case 'H':
                case 'I':
                    quarters = (sbyte)c[7] * (c[0] == 'I' ? 1 : 4);
                    dst = c[8];
                    clock = new DateTime(2000 + c[6], c[4], c[5], c[1], c[2], c[3]).AddHours(-quarters / 4.0 - dst) - DateTime.UtcNow;
                    break;
                case 'w': return site.Concat(new[] { (byte)'#' }).ToArray();
                case 'W': Array.Copy(c, 1, site, 0, 8); break;
                case 'l': return Ascii(Hex(Lst, 6) + "00#");
                case 'p': return Ascii(west ? "E#" : "W#");
                case 'g': return Ascii(Side(FromHex(c, 1, 6)) ? "E#" : "W#");
                case 'c': return Ascii((Encoding.ASCII.GetString(c, 1, 4) == "0001" ? meridian : 0).ToString("X8") + "#");
                case 'C': if (Encoding.ASCII.GetString(c, 1, 4) == "0001") meridian = int.Parse(Encoding.ASCII.GetString(c, 6, 8), NumberStyles.HexNumber); break;
                case 'x': homeAxis1 = Axis(16); homeAxis2 = Axis(17); if (mode != 0) wakeMode = mode; mode = 0; break;
                case 'y': mode = wakeMode; break;
                case 'o': Goto(Lst - homeAxis1, Wrap(homeAxis2)); break;
                case 'Y': aligned = 1; break;
                case 'K': return new[] { c[1], (byte)'#' };
                case 'P': return Aux(c[2], c[3], c.Skip(4).Take(c[1] - 1).ToArray()).Concat(new byte[c[7]]).Take(c[7]).Concat(new[] { (byte)'#' }).ToArray();
            }
            return new[] { (byte)'#' };
        }

        // An aux message to a device: its reply's data bytes (the frame's reply length pads or cuts them).
        static byte[] Aux(byte device, byte msg, byte[] a)
        {
            DateTime now = DateTime.UtcNow;
            bool raMotor = device == 16;
            if (device == 18 && !noFocuser)
                switch (msg)
                {
                    case 254: return new byte[] { 1, 5, 7, 229 };
                    case 44: return Bytes(500, 4).Concat(Bytes(59000, 4)).ToArray();
                    case 1: return Bytes(focuser, 3);
                    case 2: focuserTarget = a[0] << 16 | a[1] << 8 | a[2]; return new byte[0];
                    case 19: return new[] { focuser == focuserTarget ? (byte)0xFF : (byte)0 };
                    case 36: if (a[0] == 0) focuserTarget = focuser; else focuserTarget = 59000; return new byte[0];
                }
            if (device != 16 && device != 17) return new byte[0];
            switch (msg)
            {
                case 254: return new byte[] { 7, 11, 0, 0 };
                case 1: return Bytes((long)(Axis(device) / 360.0 * 0x1000000), 3);
                case 6:
                case 7:
                    int value = a.Aggregate(0, (v, b) => v << 8 | b), sign = msg == 7 ? -1 : 1;
                    if (raMotor && a.Length == 2 && value >= 65533) { trackRate = value == 65535 ? Sidereal : value == 65534 ? 15.0 / 3600 : 14.685 / 3600; raAxis = null; }
                    else if (raMotor) raAxis = sign * value / 1024.0 / 3600;
                    else decRate = sign * value / 1024.0 / 3600;
                    break;
                case 36:
                case 37:
                    double hc = (msg == 37 ? -1 : 1) * a[0] * 0.5;
                    if (raMotor) hcRa = hc; else hcDec = hc;
                    break;
                case 11: levelling = true; Goto(Lst, 90.0); break;
                case 18: return new[] { levelling && !targetRa.HasValue ? (byte)0xFF : (byte)0 };
                case 25: indexAt = now.AddSeconds(1); break;
                case 24: return new[] { now >= indexAt ? (byte)0xFF : (byte)0 };
                case 12: recordEnd = now.AddSeconds(2); break;
                case 22: recordEnd = now; break;
                case 21: return new[] { now < recordEnd ? (byte)0xFF : (byte)0 };     // 0xFF: a recording runs (as the driver reads it)
                case 48: return new[] { a[0] == 0x3f ? (byte)pec.Length : pec[a[0] - 0x40] };
                case 49: pec[a[0] - 0x40] = a[1]; break;
                case 38:
                    double rate = (sbyte)a[0] / 100.0 * Sidereal;
                    if (raMotor) { guideRaRate = rate; guideRaEnd = now.AddMilliseconds(a[1] * 10); }
                    else { guideDecRate = rate; guideDecEnd = now.AddMilliseconds(a[1] * 10); }
                    break;
                case 39: return new[] { now < (raMotor ? guideRaEnd : guideDecEnd) ? (byte)1 : (byte)0 };
                case 70: if (raMotor) guideRa = a[0]; else guideDec = a[0]; break;
                case 71: return new[] { raMotor ? guideRa : guideDec };
            }
            return new byte[0];
        }

        static int Length(byte b)
        {
            switch ((char)b)
            {
                case 'r': case 's': case 'b': case 'g': return 18;
                case 'R': return ns58 ? 5 : 10;
                case 'S': return 10;
                case 'H': case 'I': case 'W': return 9;
                case 'P': return 8;
                case 'C': return 14;
                case 'c': return 5;
                case 'T': case 'K': case 'y': return 2;
                default: return 1;
            }
        }

        public static void Run(string[] args)
        {
            noFocuser = args.Contains("nofocuser");
            ultima = args.Contains("ultima");
            ns58 = args.Contains("ns58");
            args = args.Where(a => a.Length > 0 && char.IsDigit(a[0])).ToArray();
            if (args.Length > 0) { major = byte.Parse(args[0].Split('.')[0]); minor = byte.Parse(args[0].Split('.')[1]); }
            if (args.Length > 1) model = byte.Parse(args[1]);
            if (model == 9) mode = wakeMode = 1;
            west = Side(ra);
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                byte[] c;
                if (ultima)
                {
                    // A command is a line ended by CR; one that is no command (a bare CR) reads the position.
                    var line = new System.Collections.Generic.List<byte>();
                    for (; b >= 0 && b != 13; b = input.ReadByte()) line.Add((byte)b);
                    c = line.Count == 0 || line[0] == '?' ? new[] { (byte)'E' } : line.ToArray();
                }
                else
                {
                    c = new byte[Length((byte)b)];
                    c[0] = (byte)b;
                    for (int i = 1; i < c.Length && (b = input.ReadByte()) >= 0; i++) c[i] = (byte)b;
                }
                byte[] reply = Answer(c);
                if (ultima) reply = new[] { c[0] }.Concat(reply ?? new byte[0]).ToArray();   // the reply starts with the command
                Console.Error.WriteLine("<- " + Show(c) + (reply == null ? "" : "  -> " + Show(reply)));
                if (reply == null) continue;
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }

        static string Show(byte[] data) => string.Concat(data.Select(x => x >= 32 && x < 127 ? ((char)x).ToString() : "[" + x.ToString("X2") + "]"));
    }
}
