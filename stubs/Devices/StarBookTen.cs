// Stand-in for a StarBook TEN mount controller (not the hardware): an HTTP service on 127.0.0.1:<port> that answers
// the GET commands of the ASCOM.StarBookTen driver with HTML pages carrying their reply in a comment, e.g.
// "<!--RA=5.5&DEC=20&GOTO=0&STATE=SCOPE-->" or "<!--OK-->", from a small state: the controller's local clock and
// site, a German mount that points (RA/Dec) and tracks, slews to a target over 2 s, moves an axis at a rate, guides
// in pulses, syncs and parks. A goto below the horizon or an unknown command gets "<!--ERROR-->".
//   mono bin/Devices.exe starbookten [port=18041] [firmware version=3.20] [mount code=12]
using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;

namespace Devices
{
    [Device("starbookten")]
    static class StarBookTen
    {
        const double GotoSeconds = 2;
        static readonly CultureInfo C = CultureInfo.InvariantCulture;
        static double version, lon = 139.5, lat = 35.25, ra, dec, parkAz = 270, parkAlt, axisRate0, axisRate1;
        static int tz = 9, mountCode, pulseRa = 15, pulseDec = 15, pulseDirection;
        static bool tracking, j2000 = true;
        static TimeSpan clockOffset;                       // controller's UTC clock minus this machine's
        static DateTime last = DateTime.UtcNow, gotoEnd, pulseEnd;
        static double fromRa, fromDec, toRa, toDec;

        public static void Run(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18041;
            version = args.Length > 1 ? double.Parse(args[1], C) : 3.20;
            mountCode = args.Length > 2 ? int.Parse(args[2]) : 12;
            ra = Lst(Now, lon); dec = 90;
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.Error.WriteLine("StarBook TEN on 127.0.0.1:" + port + ", firmware " + version.ToString("0.00", C));
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                string command = context.Request.Url.AbsolutePath.Trim('/'), reply;
                var q = context.Request.QueryString;
                try { reply = Answer(command, key => q[key]); }
                catch (Exception) { reply = "<!--ERROR-->"; }
                Console.Error.WriteLine("<- " + context.Request.Url.PathAndQuery + "  -> " + reply);
                byte[] bytes = Encoding.ASCII.GetBytes("<html><body>" + reply + "</body></html>");
                context.Response.ContentType = "text/html";
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        const string OK = "<!--OK-->";
        static DateTime Now => DateTime.UtcNow + clockOffset;

        static string Answer(string command, Func<string, string> arg)
        {
            Update();
            double az, alt;
            switch (command)
            {
                case "version": return "<!--VERSION=" + version.ToString("0.00", C) + "-->";
                case "getmountcode": return "<!--MOUNTCODE=" + mountCode + "-->";
                case "getstatus2": return "<!--RA=" + ra.ToString("f6", C) + "&DEC=" + dec.ToString("f6", C) + "&GOTO=" + (Now < gotoEnd ? 1 : 0) + "&STATE=SCOPE-->";
                case "getaltaz":
                    AltAz(HourAngle(ra), dec, lat, out az, out alt);
                    return "altitude=" + alt.ToString("f4", C) + "&azimuth=" + az.ToString("f4", C) + OK;
                case "gotoradec": return Goto(Sexagesimal(arg("ra")), Sexagesimal(arg("dec"))) ? OK : "<!--ERROR-->";
                case "align": ra = Sexagesimal(arg("ra")); dec = Sexagesimal(arg("dec")); return OK;
                case "home": Goto(Lst(Now, lon), lat >= 0 ? 90 : -90, true); return OK;
                case "set_park": AltAz(HourAngle(ra), dec, lat, out parkAz, out parkAlt); return OK;
                case "goto_park": GotoAltAz(parkAz, parkAlt); return OK;
                case "unpark": return OK;
                case "start": tracking = true; return OK;
                case "stop":
                    if (Now < gotoEnd) { toRa = ra; toDec = dec; gotoEnd = Now; }   // a goto stops where it is
                    tracking = false; axisRate0 = axisRate1 = 0;
                    return OK;
                case "gettrackstatus": return "<!--TRACK=" + (tracking ? 1 : 0) + "-->";
                case "setradectype": j2000 = arg("type") == "J2000"; return OK;
                case "getradectype": return "<!--RADECTYPE=" + (j2000 ? "J2000" : "NOW") + "-->";
                case "setpulsespeed": pulseRa = int.Parse(arg("ra")); pulseDec = int.Parse(arg("dec")); return OK;
                case "movepulse":
                    pulseDirection = int.Parse(arg("direct"));
                    pulseEnd = Now.AddMilliseconds(int.Parse(arg("duration")));
                    return OK;
                case "getguidestatus":
                    return "<!--" + string.Join("&", new[] { "RA+", "RA-", "DEC+", "DEC-" }.Select((name, i) =>
                        name + "=" + (Now < pulseEnd && i == new[] { 2, 3, 0, 1 }[pulseDirection] ? 1 : 0))) + "-->";
                case "move_axis":
                    if (arg("axis") == "0") axisRate0 = double.Parse(arg("rate"), C); else axisRate1 = double.Parse(arg("rate"), C);
                    return OK;
                case "calc_sideofpier": return "<!--PIERSIDE=" + (HourAngle(double.Parse(arg("ra"), C)) >= 0 ? 1 : 0) + "-->";
                case "get_pierside": return "<!--PIERSIDE=" + (HourAngle(ra) >= 0 ? 1 : 0) + "-->";
                case "setplace":
                    lon = Place(arg("longitude"), 'W'); lat = Place(arg("latitude"), 'S'); tz = int.Parse(arg("timezone"));
                    return OK;
                case "getplace":
                    return "<!--longitude=" + PlaceText(lon, "E", "W") + "&latitude=" + PlaceText(lat, "N", "S") + "&timezone="
                        + (tz >= 0 ? tz.ToString("00") : tz.ToString(C)) + "-->";
                case "settime":
                    int[] t = arg("TIME").Split(' ', '+').Select(int.Parse).ToArray();
                    clockOffset = new DateTime(t[0], t[1], t[2], t[3], t[4], t[5]).AddHours(-tz) - DateTime.UtcNow;
                    return OK;
                case "gettime": return "<!--TIME=" + Now.AddHours(tz).ToString("yyyy+MM+dd+HH+mm+ss", C) + "-->";
                default: return "<!--ERROR-->";
            }
        }

        // "5 30.00000" (a '+' in the query reads as a space), "-12 15.000": degrees or hours and minutes.
        static double Sexagesimal(string s)
        {
            string[] p = s.Split(' ', '+');
            double whole = double.Parse(p[0], C), minutes = double.Parse(p[1], C) / 60;
            return p[0].StartsWith("-") ? whole - minutes : whole + minutes;
        }

        // "E139 30": degrees and whole minutes, negative on the given side.
        static double Place(string s, char negative)
        {
            string[] p = s.Substring(1).Split(' ', '+');
            double v = double.Parse(p[0], C) + double.Parse(p[1], C) / 60;
            return s[0] == negative ? -v : v;
        }

        static string PlaceText(double v, string positive, string negative)
        {
            int minutes = (int)Math.Round(Math.Abs(v) * 60);
            return (v < 0 ? negative : positive) + (minutes / 60) + "+" + (minutes % 60).ToString("00");
        }

        static double HourAngle(double r) { double h = Norm24(Lst(Now, lon) - r); return h > 12 ? h - 24 : h; }

        // Local sidereal time in hours of a UTC time and an east longitude.
        static double Lst(DateTime utc, double lon) => Norm24(18.697374558 + 24.06570982441908 * (utc.ToOADate() + 2415018.5 - 2451545.0) + lon / 15);
        static double Norm24(double h) => (h % 24 + 24) % 24;
        static double Rad(double deg) => deg * Math.PI / 180;
        static double Deg(double rad) => rad * 180 / Math.PI;

        // Azimuth (from north through east) and altitude of an hour angle and declination, seen from a latitude.
        static void AltAz(double ha, double d, double lat, out double az, out double alt)
        {
            double H = Rad(ha * 15), dd = Rad(d), phi = Rad(lat);
            alt = Deg(Math.Asin(Math.Sin(phi) * Math.Sin(dd) + Math.Cos(phi) * Math.Cos(dd) * Math.Cos(H)));
            az = (Deg(Math.Atan2(-Math.Cos(dd) * Math.Sin(H), Math.Sin(dd) * Math.Cos(phi) - Math.Cos(dd) * Math.Sin(phi) * Math.Cos(H))) + 360) % 360;
        }

        // A goto to RA/Dec (tracked on arrival) or to a fixed place (home, park); false when below the horizon.
        static bool Goto(double r, double d, bool fixedPlace = false)
        {
            AltAz(HourAngle(r), d, lat, out double az, out double alt);
            if (!fixedPlace && alt < 0) return false;
            fromRa = ra; fromDec = dec; toRa = r; toDec = d;
            tracking = !fixedPlace;
            gotoEnd = Now.AddSeconds(GotoSeconds);
            return true;
        }

        static bool GotoAltAz(double az, double alt)
        {
            double A = Rad(az), h = Rad(alt), phi = Rad(lat);
            double d = Deg(Math.Asin(Math.Sin(phi) * Math.Sin(h) + Math.Cos(phi) * Math.Cos(h) * Math.Cos(A)));
            double ha = Deg(Math.Atan2(-Math.Sin(A) * Math.Cos(h), Math.Sin(h) * Math.Cos(phi) - Math.Cos(h) * Math.Sin(phi) * Math.Cos(A))) / 15;
            return Goto(Norm24(Lst(Now, lon) - ha), d, true);
        }

        // Moves the state on to now: a goto runs, an untracked mount drifts with the sky, axis moves and pulses act.
        static void Update()
        {
            DateTime now = Now, before = last;
            double seconds = (now - before).TotalSeconds;
            last = now;
            if (now < gotoEnd)
            {
                double done = 1 - (gotoEnd - now).TotalSeconds / GotoSeconds, step = Norm24(toRa - fromRa);
                ra = Norm24(fromRa + (step > 12 ? step - 24 : step) * done);
                dec = fromDec + (toDec - fromDec) * done;
                return;
            }
            if (before < gotoEnd) { ra = toRa; dec = toDec; }      // the goto ended since the last look
            if (!tracking) ra = Norm24(ra + seconds / 3600 * 1.00273790935);
            ra = Norm24(ra - axisRate0 * seconds / 15);
            dec = Math.Max(-90, Math.Min(90, dec + axisRate1 * seconds));
            if (before < pulseEnd)
            {
                double pulse = ((now < pulseEnd ? now : pulseEnd) - before).TotalSeconds;
                if (pulseDirection < 2) dec += (pulseDirection == 0 ? 1 : -1) * pulseDec / 3600.0 * pulse;
                else ra = Norm24(ra + (pulseDirection == 2 ? 1 : -1) * pulseRa / 3600.0 / 15 * pulse);
            }
        }
    }
}
