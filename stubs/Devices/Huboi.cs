// Stand-in for the Hubo-i German mount (not the hardware): answers the ":XX#" serial commands that the 087 driver
// and its server window (frmMain) send, from a small state: its two axes (the RA axis angle, 0 with the counterweight
// down, and the Dec axis, past 90 on the west side of the pier) moving towards a goto target, its park or home
// position at the goto speed, or along an axis at the selected speed, nudged by guide pulses; the side of the pier
// that a goto takes (the one its target's hour angle calls for, the other one while a flip is forced); tracking (a
// goto starts it, park and home stop it) and its rate; the four speeds (times the sidereal rate); the site and the
// clock (sidereal time, altitude and azimuth computed). Every command gets one reply ending in '#': a value, or '1'
// done and '0' refused (a goto below the horizon, a move or goto while parked, a value out of range, a command it
// does not know). Numbers are decimal.
//   socat pty,raw,echo=0,link=/tmp/ttyHUBOI EXEC:"mono bin/Devices.exe huboi"
// Arguments: the site's latitude and longitude (degrees, east positive; default 37.5 and 127.0) and the goto speed
// (degrees a second on each axis; default 5).
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using static Devices.Sky;

namespace Devices
{
    [Device("huboi")]
    static class Huboi
    {
        const double Sidereal = 15.041067 / 3600;   // degrees a second
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        static double a = 0, d = 90;                // the axes (degrees): it starts at home, at the pole
        static double goalA, goalD, parkA = 0, parkD = 90;
        static bool going, goalTracked, parking, homing, parked, atHome = true, tracking, forceFlip;
        static int moveA, moveD, rate = 3, trackingRate = 1;    // rate: the speed that a move takes
        static readonly double[] speed = { 0.5, 12, 240, 1200 };
        static double targetRa, targetDec, targetAz, targetAlt;
        static double latitude = 37.5, longitude = 127.0, gotoSpeed = 5;
        static DateTime last = DateTime.UtcNow, guideEnd = DateTime.MinValue;

        static double Lst => Sky.Lst(DateTime.UtcNow, longitude);

        static int Side => d > 90 ? 1 : 0;          // 0 east, 1 west
        static double Dec => Side == 0 ? d : 180 - d;
        static double Ha => Mod(((Side == 0 ? 90 : -90) - a) / 15 + 12, 24) - 12;
        static double Ra => Mod(Lst - Ha, 24);

        // Brings the mount up to now: a tracking mount turns its RA axis with the sky, a goto and the moves run on.
        static void Update()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (tracking)
            {
                a -= Sidereal * dt;
                if (going && goalTracked) goalA -= Sidereal * dt;
            }
            if (going)
            {
                double step = gotoSpeed * dt;
                a = Toward(a, goalA, step);
                d = Toward(d, goalD, step);
                if (a == goalA && d == goalD)
                {
                    going = false;
                    if (parking) { parking = false; parked = true; }
                    if (homing) { homing = false; atHome = true; }
                }
            }
            double move = speed[rate] * 15 / 3600 * dt;
            a += moveA * move;
            if (moveD != 0) d = Side == 0 ? Math.Max(-90, Math.Min(90, d + moveD * move)) : Math.Max(90, Math.Min(270, d - moveD * move));
        }

        // The axes for an hour angle and declination on a side of the pier; the RA axis turns within +-180.
        static void Axes(double ha, double dec, int side, out double axisA, out double axisD)
        {
            axisD = side == 0 ? dec : 180 - dec;
            axisA = Mod((side == 0 ? 90 : -90) - 15 * ha + 180, 360) - 180;
        }

        static string Goto(double ha, double dec)
        {
            ha = Mod(ha + 12, 24) - 12;
            if (parked || Horizon(ha, dec, latitude).alt < 0) return "0";
            Axes(ha, dec, (ha >= 0 ? 0 : 1) ^ (forceFlip ? 1 : 0), out goalA, out goalD);
            going = goalTracked = tracking = true;
            parking = homing = atHome = false;
            moveA = moveD = 0;
            return "1";
        }

        static string GoHome(double toA, double toD)
        {
            goalA = toA;
            goalD = toD;
            going = true;
            goalTracked = tracking = atHome = false;
            moveA = moveD = 0;
            return "1";
        }

        static string Answer(string cmd)
        {
            Update();
            var h = Horizon(Ha, Dec, latitude);
            switch (cmd)
            {
                case "GU":
                    return (going || moveA != 0 || moveD != 0 ? "1" : "0") + (parked ? "1" : "0") + (atHome ? "1" : "0") + (tracking ? "1" : "0")
                        + (DateTime.UtcNow < guideEnd ? "1" : "0") + Side + trackingRate;
                case "GR": return Ra.ToString("0.000000", Inv);
                case "GD": return Dec.ToString("+0.000000;-0.000000", Inv);
                case "GA": return h.alt.ToString("+0.000000;-0.000000", Inv);
                case "GZ": return h.az.ToString("0.000000", Inv);
                case "GX": return a.ToString("+0.000000;-0.000000", Inv);
                case "Gt": return latitude.ToString("+0.000000;-0.000000", Inv);
                case "Gg": return longitude.ToString("+0.000000;-0.000000", Inv);
                case "MS": return Goto(Lst - targetRa, targetDec);
                case "MA":
                    // the hour angle and declination of the alt-az target
                    double z = targetAz * Math.PI / 180, e = targetAlt * Math.PI / 180, p = latitude * Math.PI / 180;
                    double dec = Math.Asin(Math.Sin(e) * Math.Sin(p) + Math.Cos(e) * Math.Cos(p) * Math.Cos(z));
                    double ha = Math.Atan2(-Math.Sin(z) * Math.Cos(e), Math.Sin(e) * Math.Cos(p) - Math.Cos(e) * Math.Sin(p) * Math.Cos(z));
                    return Goto(ha * 12 / Math.PI, dec * 180 / Math.PI);
                case "CM":
                    if (parked) return "0";
                    Axes(Lst - targetRa, targetDec, Side, out a, out d);
                    return "1";
                case "Q": going = parking = homing = false; moveA = moveD = 0; return "1";
                case "RG": rate = 0; return "1";
                case "RC": rate = 1; return "1";
                case "RM": rate = 2; return "1";
                case "RS": rate = 3; return "1";
                case "Me": case "Mw": case "Ms": case "Mn":
                    if (parked) return "0";
                    going = atHome = false;
                    if (cmd[1] == 'e' || cmd[1] == 'w') moveA = cmd[1] == 'e' ? 1 : -1;
                    else moveD = cmd[1] == 's' ? 1 : -1;
                    return "1";
                case "CtR": trackingRate = 1; return "1";
                case "CtS": trackingRate = 2; return "1";
                case "CtM": trackingRate = 3; return "1";
                case "Te": if (parked) return "0"; tracking = true; return "1";
                case "Td": tracking = false; return "1";
                case "Sf0": case "Sf1": forceFlip = cmd == "Sf1"; return "1";
                case "hP": if (!parked) { GoHome(parkA, parkD); parking = true; } return "1";
                case "hU": parked = false; return "1";
                case "hS": parkA = a; parkD = d; return "1";
                case "hF": if (parked) return "0"; GoHome(0, 90); homing = true; return "1";
            }
            Match m;
            if ((m = Regex.Match(cmd, @"^Cu([0-3])$")).Success) return speed[int.Parse(m.Groups[1].Value)].ToString("0.###", Inv);
            if ((m = Regex.Match(cmd, @"^Cu([0-3])=(\d+(?:\.\d+)?)$")).Success)
            {
                int n = int.Parse(m.Groups[1].Value);
                double v = double.Parse(m.Groups[2].Value, Inv);
                if (n == 0 ? v <= 0 || v >= 1 : v < 1 || v > 2000) return "0";
                speed[n] = v;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^Mg([nsew])(\d+)$")).Success)
            {
                if (parked || going || moveA != 0 || moveD != 0) return "0";
                int ms = int.Parse(m.Groups[2].Value);
                double step = speed[0] * 15 / 3600 * ms / 1000;
                char dir = m.Groups[1].Value[0];
                if (dir == 'e' || dir == 'w') a += dir == 'e' ? step : -step;
                else d = Side == 0 ? Math.Min(90, d + (dir == 'n' ? step : -step)) : Math.Max(90, d - (dir == 'n' ? step : -step));
                guideEnd = DateTime.UtcNow.AddMilliseconds(ms);
                atHome = false;
                return "1";
            }
            if ((m = Regex.Match(cmd, @"^S([rdzatg])([+-]?\d+(?:\.\d+)?)$")).Success)
            {
                double v = double.Parse(m.Groups[2].Value, Inv);
                switch (m.Groups[1].Value)
                {
                    case "r": if (v < 0 || v >= 24) return "0"; targetRa = v; break;
                    case "d": if (Math.Abs(v) > 90) return "0"; targetDec = v; break;
                    case "z": if (v < 0 || v > 360) return "0"; targetAz = v; break;
                    case "a": if (Math.Abs(v) > 90) return "0"; targetAlt = v; break;
                    case "t": if (Math.Abs(v) > 90) return "0"; latitude = v; break;
                    case "g": if (Math.Abs(v) > 180) return "0"; longitude = v; break;
                }
                return "1";
            }
            return "0";
        }

        public static void Run(string[] args)
        {
            if (args.Length > 0) latitude = double.Parse(args[0], Inv);
            if (args.Length > 1) longitude = double.Parse(args[1], Inv);
            if (args.Length > 2) gotoSpeed = double.Parse(args[2], Inv);
            Text.Serve('#', command =>
            {
                int start = command.LastIndexOf(':');
                return Answer(start < 0 ? "" : command.Substring(start + 1, command.Length - start - 2)) + "#";
            });
        }
    }
}
