// Stand-in for the ElbeRa hand controller (not the hardware): answers the binary serial commands of the
// ASCOM.ElbeRa.Telescope driver from a small state. Command bytes: 'E' identify (RA/Dec, 4 hex digits each),
// 'V' version, 'e' RA/Dec (8 hex digits each, a fraction of a turn), 'r' goto, 's' sync, 'L' goto in progress,
// 'M' cancel goto, 't'/'T' track mode, 'p' pointing state, 'h'/'H' time, 'w'/'W' location, 'm' model, 'K' echo,
// 'P' aux pass-through (guide rates on the axes: 16 RA/azm, 17 Dec/alt; messages 6 positive, 7 negative; a rate is
// in quarter arc-seconds a second, 65535/65534/65533 are the sidereal/solar/lunar tracking rates). Replies end in
// '#'. A goto moves both axes towards the target at SlewRate; a guide rate moves an axis; an axis that does not
// follow the sky lets RA drift. Protocol 2 ("v2"): '?' gets '#', a one-byte command four raw bytes, a longer one '@'.
//   socat pty,raw,echo=0,link=/tmp/ttyElbeRa EXEC:"mono bin/Devices.exe elbera [version]"
// version: six hex digits as the controller sends them (default 042606, i.e. 4.38.06), a.b.c for the raw-byte
// form, or v2.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Devices
{
    [Device("elbera")]
    static class ElbeRa
    {
        const double SlewRate = 10.0;                                  // deg/s on each axis during a goto
        const double Sidereal = 15.041 / 3600, Solar = 15.0 / 3600, Lunar = 14.685 / 3600;
        static double ra = 0.0, dec = 90.0;                            // degrees, where the mount points
        static double? targetRa, targetDec;                            // the goto under way
        static double trackRate = Sidereal, decRate;                   // deg/s
        static double? raAxis;                                         // an RA axis rate set by a guide rate
        static byte trackMode = 2, model = 5, tz, dst;
        static byte[] location = { 52, 31, 0, 0, 13, 24, 0, 0 };        // lat d m s N/S, long d m s E/W
        static TimeSpan clock = TimeSpan.Zero;                         // mount time less this computer's UTC
        static DateTime last = DateTime.UtcNow;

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
                return;
            }
            double axis = raAxis ?? (trackMode != 0 ? trackRate : 0.0);
            ra = Norm(ra + (Sidereal - axis) * dt);
            dec = Math.Max(-90.0, Math.Min(90.0, dec + decRate * dt));
        }

        static double Wrap(double d) { d = Norm(d); return d > 180.0 ? d - 360.0 : d; }

        static double Norm(double d) { d %= 360.0; return d < 0.0 ? d + 360.0 : d; }

        static string Hex(double deg, int digits) =>
            ((long)(Norm(deg) / 360.0 * Math.Pow(16, digits))).ToString("X" + digits);

        static double FromHex(byte[] c, int index) =>
            Wrap(long.Parse(Encoding.ASCII.GetString(c, index, 6), NumberStyles.HexNumber) * 360.0 / 0x1000000);

        static double Site(int i) => (location[i] + location[i + 1] / 60.0 + location[i + 2] / 3600.0) * (location[i + 3] == 1 ? -1 : 1);

        static DateTime Utc => DateTime.UtcNow + clock;

        static byte[] Answer(byte[] c, bool v2)
        {
            Advance();
            int arg;
            switch ((char)c[0])
            {
                case '?': return v2 ? new[] { (byte)'#' } : null;
                case 'E':
                    if (v2) return new[] { Hex(ra, 4), Hex(dec, 4) }.SelectMany(h => new[] { Convert.ToByte(h.Substring(0, 2), 16), Convert.ToByte(h.Substring(2), 16) }).ToArray();
                    return Ascii(Hex(ra, 4) + "," + Hex(dec, 4) + "#");
                case 'e': return Ascii(Hex(ra, 6) + "00," + Hex(dec, 6) + "00#");
                case 'V': return v2 ? new byte[] { 2, 0, 0, 0 } : version;
                case 'r':
                case 's':
                    double r = FromHex(c, 1), d = FromHex(c, 10);
                    if (c[0] == 's') { ra = Norm(r); dec = d; }
                    else { targetRa = Norm(r); targetDec = d; raAxis = null; decRate = 0.0; }
                    break;
                case 'L': return Ascii(targetRa.HasValue ? "1#" : "0#");
                case 'M': targetRa = targetDec = null; break;
                case 't': return new[] { trackMode, (byte)'#' };
                case 'T': trackMode = c[1]; raAxis = null; break;
                case 'p':
                    double ha = Wrap((Gmst(Utc) + Site(4) / 15.0) * 15.0 - ra);
                    return Ascii(ha < 0.0 ? "E#" : "W#");
                case 'h':
                    DateTime local = Utc.AddHours((sbyte)tz + dst);
                    return new byte[] { (byte)local.Hour, (byte)local.Minute, (byte)local.Second, (byte)local.Month, (byte)local.Day, (byte)(local.Year - 2000), tz, dst, (byte)'#' };
                case 'H':
                    tz = c[7]; dst = c[8];
                    clock = new DateTime(2000 + c[6], c[4], c[5], c[1], c[2], c[3]).AddHours(-(sbyte)tz - dst) - DateTime.UtcNow;
                    break;
                case 'w': return location.Concat(new[] { (byte)'#' }).ToArray();
                case 'W': Array.Copy(c, 1, location, 0, 8); break;
                case 'm': return new[] { model, (byte)'#' };
                case 'K': return new[] { c[1], (byte)'#' };
                case 'P':
                    arg = c[4] << 8 | c[5];
                    double rate = (c[3] == 7 ? -1 : 1) * arg / 14400.0;
                    if (c[2] == 16)
                    {
                        if (arg >= 65533) { trackRate = arg == 65535 ? Sidereal : arg == 65534 ? Solar : Lunar; raAxis = null; }
                        else raAxis = rate;
                    }
                    else if (c[2] == 17) decRate = rate;
                    return new byte[c[7]].Concat(new[] { (byte)'#' }).ToArray();
            }
            if (v2) return c.Length == 1 ? new byte[4] : new[] { (byte)'@' };
            return new[] { (byte)'#' };
        }

        static double Gmst(DateTime utc) => 18.697374558 + 24.06570982441908 * (utc.ToOADate() + 2415018.5 - 2451545.0);

        static byte[] Ascii(string s) => Encoding.ASCII.GetBytes(s);

        static byte[] version;

        static int Length(byte b)
        {
            switch ((char)b)
            {
                case 'r': case 's': case 'b': return 18;
                case 'R': case 'S': case 'B': return 10;
                case 'H': case 'W': return 9;
                case 'P': return 8;
                case 'T': case 'K': return 2;
                default: return 1;
            }
        }

        public static void Run(string[] args)
        {
            string v = args.Length > 0 ? args[0] : "042606";
            bool v2 = v == "v2";
            version = v.Contains('.') ? v.Split('.').Select(byte.Parse).Concat(new[] { (byte)'#' }).ToArray() : Ascii(v + "#");
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                var c = new byte[Length((byte)b)];
                c[0] = (byte)b;
                for (int i = 1; i < c.Length && (b = input.ReadByte()) >= 0; i++) c[i] = (byte)b;
                byte[] reply = Answer(c, v2);
                Console.Error.WriteLine("<- " + Show(c) + (reply == null ? "" : "  -> " + Show(reply)));
                if (reply == null) continue;
                output.Write(reply, 0, reply.Length);
                output.Flush();
            }
        }

        static string Show(byte[] data) => string.Concat(data.Select(x => x >= 32 && x < 127 ? ((char)x).ToString() : "[" + x.ToString("X2") + "]"));
    }
}
