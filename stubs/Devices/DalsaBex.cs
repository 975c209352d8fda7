// Stand-in for the DalsaBex mount (not the hardware): answers the JSON requests of the 091 driver and window
// ({"instruction":...}, one object at a time, with or without line breaks) with one JSON object ended by '#',
// from a small state: position (RA hours, Dec degrees) on a clock that get_infor sets, site, work mode, tracking
// and its rate, guide factor. A goto ("search") runs at 30 degrees a second and is refused (status "2") for a
// target below the horizon; home and park run there the same way. Hand keys move an axis at 2^(speed-1) x
// sidereal while held, manual_move at the rate given (up to 4 degrees a second, the "max" reply). Without
// tracking the RA follows the sky; at lunar or solar rate it drifts. A value out of range gets status "error".
// Arguments: [device name [firmware]].
//   socat pty,raw,echo=0,link=/tmp/ttyDalsaBex EXEC:"mono bin/Devices.exe dalsabex"
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Devices
{
    [Device("dalsabex")]
    static class DalsaBex
    {
        const double Sidereal = 15.0410671787 / 3600, MaxRate = 4.0, GotoRate = 30.0;   // degrees a second
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static string name = "DalsaBex EQ", firmware = "1.0.5";
        static TimeSpan clockOffset = TimeSpan.Zero;
        static double ra = 0, dec = 90, lon = 0, lat = 0, elev = 0;
        static double? targetRa, targetDec;                             // a goto running
        static int pendingHomePos, homePos = 1;                         // home_pos reached when the goto ends
        static double raRate, decRate;                                  // hand motion, degrees a second
        static bool tracking = true;
        static string mode = "EQ", trackSpeed = "1";
        static int factor = 5;
        static DateTime shutterUntil, last = DateTime.UtcNow;

        public static void Run(string[] args)
        {
            if (args.Length > 0) name = args[0];
            if (args.Length > 1) firmware = args[1];
            ra = Lst();
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            var request = new StringBuilder();
            int depth = 0, b;
            bool quoted = false;
            while ((b = input.ReadByte()) >= 0)
            {
                char c = (char)b;
                if (depth == 0 && c != '{') continue;
                request.Append(c);
                if (quoted) { if (c == '"') quoted = false; continue; }
                if (c == '"') quoted = true;
                else if (c == '{') depth++;
                else if (c == '}' && --depth == 0)
                {
                    string reply = Answer(Fields(request.ToString())) + "#";
                    Console.Error.WriteLine("<- " + Regex.Replace(request.ToString(), @"\s+", " ") + "  -> " + reply);
                    request.Clear();
                    byte[] bytes = Encoding.UTF8.GetBytes(reply);
                    output.Write(bytes, 0, bytes.Length);
                    output.Flush();
                }
            }
        }

        // The members of a flat JSON object: strings and numbers, as text.
        static Dictionary<string, string> Fields(string json) =>
            Regex.Matches(json, @"""([^""]+)""\s*:\s*(?:""([^""]*)""|([^,}\s]+))").Cast<Match>()
                .ToDictionary(m => m.Groups[1].Value, m => m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value);

        static bool Number(Dictionary<string, string> f, string key, out double value) =>
            double.TryParse(f.TryGetValue(key, out string s) ? s.Replace(',', '.') : null, NumberStyles.Float, Inv, out value);

        static string Json(params object[] pairs)
        {
            var members = new List<string>();
            for (int i = 0; i < pairs.Length; i += 2)
                members.Add("\"" + pairs[i] + "\":" + (pairs[i + 1] is string s ? "\"" + s + "\"" : Convert.ToString(pairs[i + 1], Inv)));
            return "{" + string.Join(",", members) + "}";
        }

        static string Answer(Dictionary<string, string> f)
        {
            Advance();
            string instruction = f.TryGetValue("instruction", out string i) ? i : "";
            string ok = "ok";
            double v;
            switch (instruction)
            {
                case "status":
                    Horizontal(ra, dec, out double az, out double alt);
                    int state = targetRa != null ? 2 : raRate != 0 || decRate != 0 ? 3 : tracking ? 1 : 0;
                    return Json("instruction", "status", "driver_status", state, "m_ra", Math.Round(ra, 6), "m_dec", Math.Round(dec, 6),
                        "m_az", Math.Round(az, 6), "m_alt", Math.Round(alt, 6), "voltage", 12, "home_pos", homePos);
                case "get_infor":
                    if (long.TryParse(f.TryGetValue("utc", out string utc) ? utc : "", out long seconds))
                        clockOffset = new DateTime(1970, 1, 1).AddSeconds(seconds) - DateTime.UtcNow;
                    return Json("instruction", "get_infor", "DEVICE_NAME", name, "FIRMWARE_VER", firmware);
                case "work_mode":
                    if (f.TryGetValue("mode", out string m) && (m == "AZ" || m == "EQ" || m == "SKY")) mode = m;
                    return Json("instruction", "work_mode", "mode", mode);
                case "track":
                    if (f.TryGetValue("speed", out string speed))
                    {
                        if ("0123".Contains(speed) && speed.Length == 1) trackSpeed = speed; else ok = "error";
                    }
                    return Json("instruction", "track", "status", ok);
                case "track_on":
                    if (f.TryGetValue("onoff", out string on)) { tracking = on == "1"; if (tracking) homePos = 0; }
                    if (Number(f, "latitude", out v) && Math.Abs(v) <= 90) lat = v;
                    return Json("instruction", "track_on", "onoff", tracking ? "true" : "false");
                case "factor":
                    if (Number(f, "fvalue", out v) && v >= 1 && v <= 9) factor = (int)v;
                    return Json("instruction", "factor", "fvalue", factor.ToString(Inv));
                case "hand":
                    Number(f, "key", out double key); Number(f, "speed", out double hs); Number(f, "act", out double act);
                    if (key < 1 || key > 4 || hs < 1 || hs > 9 || (act != 1 && act != 2)) ok = "error";
                    else
                    {
                        double rate = act == 1 ? Math.Pow(2, hs - 1) * Sidereal : 0;
                        if (key <= 2) decRate = key == 1 ? rate : -rate; else raRate = key == 3 ? rate : -rate;
                        Moved(rate);
                    }
                    return Json("instruction", "hand", "status", ok);
                case "manual_move":
                    Number(f, "dir", out double axis); Number(f, "speed", out double ms); Number(f, "onoff", out double go);
                    if ((axis != 0 && axis != 1) || Math.Abs(ms) > MaxRate) ok = "error";
                    else
                    {
                        double rate = go == 1 ? ms : 0;
                        if (axis == 0) raRate = rate; else decRate = rate;
                        Moved(rate);
                    }
                    return Json("instruction", "manual_move", "status", ok);
                case "search":
                    Number(f, "ra", out double r); Number(f, "dec", out double d);
                    Horizontal(r, d, out _, out double targetAlt);
                    if (r < 0 || r >= 24 || Math.Abs(d) > 90 || targetAlt < 0) return Json("instruction", "search", "status", "2");
                    Goto(r, d, 0);
                    return Json("instruction", "search", "status", "1");
                case "home_park":
                    f.TryGetValue("mode", out string hp);
                    if (hp == "home") Goto(Lst(), lat >= 0 ? 90 : -90, 1);
                    else if (hp == "park") Goto(Lst(), 0, 2);
                    else ok = "error";
                    return Json("instruction", "home_park", "status", ok);
                case "pulse":
                    f.TryGetValue("dir", out string dir);
                    Number(f, "pulse", out double pulse);
                    double step = factor * 0.1 * Sidereal * pulse / 1000;
                    switch (dir)
                    {
                        case "N": dec = Math.Min(90, dec + step); break;
                        case "S": dec = Math.Max(-90, dec - step); break;
                        case "E": ra = Hours(ra + step / 15); break;
                        case "W": ra = Hours(ra - step / 15); break;
                        default: ok = "error"; break;
                    }
                    return Json("instruction", "pulse", "status", ok);
                case "camera_shutter":
                    if (Number(f, "timer", out v) && v > 0) shutterUntil = Now().AddMilliseconds(v); else ok = "error";
                    return Json("instruction", "camera_shutter", "status", ok);
                case "max":
                    return Json("instruction", "max", "max_value", MaxRate);
                case "all_site":
                case "site_long":
                case "site_lat":
                case "site_elev":
                    double newLon = lon, newLat = lat, newElev = elev;
                    if (f.ContainsKey("longitude") && !(Number(f, "longitude", out newLon) && Math.Abs(newLon) <= 180)) ok = "error";
                    if (f.ContainsKey("latitude") && !(Number(f, "latitude", out newLat) && Math.Abs(newLat) <= 90)) ok = "error";
                    if (f.ContainsKey("elevation") && !Number(f, "elevation", out newElev)) ok = "error";
                    if (ok == "ok") { lon = newLon; lat = newLat; elev = newElev; }
                    return Json("instruction", "site", "status", ok);
            }
            return Json("instruction", instruction, "status", "error");
        }

        static DateTime Now() => DateTime.UtcNow + clockOffset;

        static double Hours(double h) => (h % 24 + 24) % 24;

        // Local sidereal time (hours) on the mount's clock, from the mean sidereal time at Greenwich.
        static double Lst() => Hours(18.697374558 + 24.06570982441908 * ((Now() - new DateTime(2000, 1, 1, 12, 0, 0)).TotalDays) + lon / 15);

        static void Horizontal(double r, double d, out double az, out double alt)
        {
            double h = (Lst() - r) * 15 * Math.PI / 180, de = d * Math.PI / 180, la = lat * Math.PI / 180;
            double sinAlt = Math.Sin(de) * Math.Sin(la) + Math.Cos(de) * Math.Cos(la) * Math.Cos(h);
            alt = Math.Asin(sinAlt) * 180 / Math.PI;
            az = (Math.Atan2(-Math.Sin(h) * Math.Cos(de), Math.Sin(de) * Math.Cos(la) - Math.Cos(de) * Math.Sin(la) * Math.Cos(h)) * 180 / Math.PI + 360) % 360;
        }

        static void Goto(double r, double d, int reachHomePos)
        {
            raRate = decRate = 0;
            targetRa = r; targetDec = d; pendingHomePos = reachHomePos; homePos = 0;
        }

        // Moving or stopping an axis by hand ends a goto (an abort); a move leaves home or park.
        static void Moved(double rate)
        {
            targetRa = targetDec = null;
            if (rate != 0) homePos = 0;
        }

        // Moves the state on to now: a running goto, hand motion, and the sky's turn where the mount does not track.
        static void Advance()
        {
            DateTime now = DateTime.UtcNow;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (targetRa != null)
            {
                double dRa = Hours(targetRa.Value - ra + 12) - 12, dDec = targetDec.Value - dec, reach = GotoRate * dt;
                ra = Hours(ra + Math.Sign(dRa) * Math.Min(Math.Abs(dRa), reach / 15));
                dec += Math.Sign(dDec) * Math.Min(Math.Abs(dDec), reach);
                if (Math.Abs(dRa) * 15 <= reach && Math.Abs(dDec) <= reach)
                {
                    targetRa = targetDec = null;
                    homePos = pendingHomePos;
                    if (homePos == 2) tracking = false;
                }
                return;
            }
            ra = Hours(ra + raRate * dt / 15);
            dec = Math.Max(-90, Math.Min(90, dec + decRate * dt));
            // Tracking holds the RA at the sidereal rate; lunar and solar lag behind it, King almost not.
            double lag = !tracking ? Sidereal : trackSpeed == "3" ? 0.356 / 3600 : trackSpeed == "2" ? 0.041 / 3600 : trackSpeed == "0" ? 0.0042 / 3600 : 0;
            ra = Hours(ra + lag * dt / 15);
        }
    }
}
