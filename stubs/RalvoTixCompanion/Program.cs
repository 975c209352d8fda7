// Stand-in for "ralvoTix Remote Control Center", the companion program of the ralvoTix Telescope driver
// (020_ASCOMralvoTix), and for the mount behind it (neither is rebuilt). The driver talks to it only through
// values of the ASCOM Profile (driver ASCOM.ralvoTix.Telescope): it queues a mount command in slot NN = Pos mod 100
// ("~CmdNN", "~LenNN" the length of the mount's answer, "~ReNN" cleared last) and moves "Pos" on; this program
// takes each slot once all three are written, works the command on its mount and leaves the answer in "~ReNN"
// (none for a length of 0), then deletes "~CmdNN" and "~LenNN". It writes the state that the driver reads:
// "Alive", "Model", "RA" (1/3600000 h), "Dec", "Alt", "Azi" (1/360000 degree), "Slewing", "Tracking",
// "TrackingRate" (0 sidereal, 1 lunar, 2 solar, 3 King), "Home", "Parked", "JD" (the mount's clock), "Lat", "Lon"
// (degrees, east positive), "TimeZone" (minutes), "DST", and at start "Elevation" and the driver's "Connections",
// "Pos", "TimeLat", "TimeLon". A value that the driver wrote ahead of a command and that still differs from the
// mount's state two checks later is put right.
// The mount: where it points moves toward a goto target (":Sr/:Sd" or ":Sz/:Sa", then ":MS#"), its home at the
// pole on the meridian (":MH#"; it starts there) or a park target (":MP1#") at 10 degrees a second on each axis,
// by ":me/:mw/:mn/:ms#" at the speed ":SR1#".."SR9#" chose until ":qR#/:qD#" or ":Q#", and by guide pulses
// (":Mn01000#") at the guide rate (":RG048#" sets, ":AG#" answers "048#"; units of 1/24000 degree a second). It
// tracks (":ST1#/:ST0#") at the rate ":RT0#".."RT3#" gave, else keeps its hour angle. ":CM#" syncs to the target, ":St/:Sg" set the site (answered by
// ":Gt#/:Gg#" as "+120600#", arcseconds), ":SC" and ":SL" its clock in local time. Other set commands answer "1".
// Model 46 is an alt-az mount: its axes move in azimuth and altitude.
// Start it through start.sh beside this file, which runs it under the name that the driver looks for:
//   sh stubs/RalvoTixCompanion/start.sh [model] [latitude] [longitude] [elevation m] [time zone minutes] [DST 0|1]
// (defaults 60, 48.5, 9.25, 420, 60, 0). It runs until Ctrl+C, which leaves "Alive" 0.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using ASCOM.Utilities;

static class Program
{
    const string Id = "ASCOM.ralvoTix.Telescope";
    const double GotoSpeed = 10.0;                              // degrees a second, on each axis
    static readonly int[] Speeds = { 1, 2, 8, 16, 64, 128, 256, 512, 900 };   // ":SR1#".."SR9#", 1/240 degree a second
    static readonly double[] TrackRates = { 15.041067, 14.685, 15.0, 15.0369 };  // arcseconds a second
    static readonly Profile profile = new Profile { DeviceType = "Telescope" };

    static int model = 60, timeZone = 60, dst, speed = 9, guide = 50, trackRate;
    static double lat = 48.5, lon = 9.25;
    static double ra, dec;                                      // where the mount points (hours, degrees)
    static bool tracking, parked, home, parking, homing, altAzTarget;
    static bool gotoActive, gotoAltAz;
    static double goal1, goal2;                                 // goto goal: RA/Dec or Azi/Alt
    static double targetRa, targetDec, targetAzi, targetAlt;
    static readonly double[] moving = new double[2];            // degrees a second on the primary, secondary axis
    static readonly DateTime[] pulseEnd = { DateTime.MinValue, DateTime.MinValue };
    static readonly int[] pulseSign = new int[2];
    static TimeSpan clock;                                      // the mount's clock less UTC
    static string dateSet;
    static readonly Dictionary<string, string> written = new Dictionary<string, string>();
    static readonly HashSet<string> stale = new HashSet<string>();

    static int Main(string[] args)
    {
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        if (args.Length > 0) model = int.Parse(args[0]);
        if (args.Length > 1) lat = double.Parse(args[1]);
        if (args.Length > 2) lon = double.Parse(args[2]);
        if (args.Length > 4) timeZone = int.Parse(args[4]);
        if (args.Length > 5) dst = int.Parse(args[5]);
        Write("Alive", "0");
        for (int i = 0; i < 100; i++)
            foreach (string slot in new[] { "~Cmd", "~Len", "~Re" })
                if (Read(slot + i.ToString("d2")) != null) profile.DeleteValue(Id, slot + i.ToString("d2"), "");
        if (Read("Pos") == null) Write("Pos", "0");
        foreach (string name in new[] { "TimeLat", "TimeLon" })
            if (Read(name) == null) Write(name, "0");
        Write("Connections", "0");
        Write("Model", model.ToString());
        Write("Elevation", args.Length > 3 ? args[3] : "420");
        Write("TimeZone", timeZone.ToString());
        Write("DST", dst.ToString());
        ra = Lst(DateTime.UtcNow);                                      // at home: the pole, on the meridian
        dec = lat >= 0 ? 90 : -90;
        home = true;
        Publish(true);
        Write("Alive", "1");
        bool stop = false;
        Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop = true; };
        Console.Error.WriteLine("ralvoTix companion: model " + model + ", site " + lat + " " + lon);

        int next = int.Parse(profile.GetValue(Id, "Pos"));
        DateTime last = DateTime.UtcNow, checkedAt = last;
        while (!stop)
        {
            int pos = int.Parse(profile.GetValue(Id, "Pos"));
            if (pos < next) next = pos;
            for (; next < pos; next++)
            {
                string n = (next % 100).ToString("d2");
                string command = Read("~Cmd" + n), length = Read("~Len" + n);
                if (command == null || length == null || Read("~Re" + n) != "") break;    // not all written yet
                string reply = Answer(command, DateTime.UtcNow);
                if (reply == null && length != "0") reply = "1";
                Console.Error.WriteLine("<- " + command + (reply == null ? "" : "  -> " + reply));
                if (reply == null) profile.DeleteValue(Id, "~Re" + n, ""); else profile.WriteValue(Id, "~Re" + n, reply);
                profile.DeleteValue(Id, "~Cmd" + n, "");
                profile.DeleteValue(Id, "~Len" + n, "");
            }
            DateTime now = DateTime.UtcNow;
            Step((now - last).TotalSeconds, now);
            last = now;
            bool check = (now - checkedAt).TotalMilliseconds >= 200;
            if (check) checkedAt = now;
            Publish(check);
            Thread.Sleep(20);
        }
        Write("Alive", "0");
        return 0;
    }

    static string Read(string name) => profile.GetValue(Id, name, "", null);

    static void Write(string name, string value)
    {
        profile.WriteValue(Id, name, value);
        written[name] = value;
    }

    static double Mod(double v, double m) => (v % m + m) % m;

    static double JD(DateTime utc) => 2451545.0 + (utc - new DateTime(2000, 1, 1, 12, 0, 0)).TotalDays;

    static double Lst(DateTime utc) => Mod(280.46061837 + 360.98564736629 * (JD(utc + clock) - 2451545.0) + lon, 360) / 15;

    const double Rad = Math.PI / 180;

    // Altitude and azimuth (north 0, east 90) of where the mount points.
    static void AltAz(DateTime utc, out double alt, out double azi)
    {
        double h = (Lst(utc) - ra) * 15 * Rad, d = dec * Rad, p = lat * Rad;
        alt = Math.Asin(Math.Sin(d) * Math.Sin(p) + Math.Cos(d) * Math.Cos(p) * Math.Cos(h)) / Rad;
        azi = Mod(Math.Atan2(-Math.Sin(h) * Math.Cos(d), Math.Sin(d) * Math.Cos(p) - Math.Cos(d) * Math.Sin(p) * Math.Cos(h)) / Rad, 360);
    }

    static void SetPointing(double azi, double alt, DateTime utc)
    {
        double a = azi * Rad, e = alt * Rad, p = lat * Rad;
        dec = Math.Asin(Math.Sin(e) * Math.Sin(p) + Math.Cos(e) * Math.Cos(p) * Math.Cos(a)) / Rad;
        double h = Math.Atan2(-Math.Sin(a) * Math.Cos(e), Math.Sin(e) * Math.Cos(p) - Math.Cos(e) * Math.Sin(p) * Math.Cos(a)) / Rad;
        ra = Mod(Lst(utc) - h / 15, 24);
    }

    static void Goto(bool altAz, double to1, double to2, bool toPark, bool toHome)
    {
        gotoActive = true;
        gotoAltAz = altAz;
        goal1 = to1;
        goal2 = to2;
        parking = toPark;
        homing = toHome;
        home = false;
    }

    // Moves the mount on by dt seconds: tracking, a goto, the axes and the guide pulses.
    static void Step(double dt, DateTime now)
    {
        double rate = tracking && !parked ? TrackRates[trackRate] : 0;
        ra = Mod(ra + dt * (15.041067 - rate) / 15 / 3600, 24);
        double[] turn = new double[2];
        for (int axis = 0; axis < 2; axis++)
        {
            turn[axis] = moving[axis] * dt;
            double pulse = Math.Min(dt, (pulseEnd[axis] - now).TotalSeconds + dt);
            if (pulse > 0) turn[axis] += pulseSign[axis] * guide / 24000.0 * pulse;
        }
        if (turn[0] != 0 || turn[1] != 0)
        {
            home = false;
            if (model == 46)
            {
                AltAz(now, out double alt, out double azi);
                SetPointing(Mod(azi + turn[0], 360), Math.Max(-90, Math.Min(90, alt + turn[1])), now);
            }
            else
            {
                ra = Mod(ra + turn[0] / 15, 24);
                dec = Math.Max(-90, Math.Min(90, dec + turn[1]));
            }
        }
        if (!gotoActive) return;
        double step = GotoSpeed * dt, from1, from2, k = gotoAltAz ? 1 : 15;
        if (gotoAltAz) AltAz(now, out from2, out from1);
        else { from1 = ra * 15; from2 = dec; }
        double d1 = Mod(goal1 * k - from1 + 180, 360) - 180, d2 = goal2 - from2;
        gotoActive = Math.Abs(d1) > step || Math.Abs(d2) > step;
        double to1 = gotoActive ? Mod(from1 + Math.Max(-step, Math.Min(step, d1)), 360) / k : goal1;
        double to2 = gotoActive ? from2 + Math.Max(-step, Math.Min(step, d2)) : goal2;
        if (gotoAltAz) SetPointing(to1, to2, now);
        else { ra = to1; dec = to2; }
        if (gotoActive) return;
        if (parking) { parked = true; tracking = false; }
        home = homing;
        parking = homing = false;
    }

    // Works one mount command; gives the answer of a query, else null.
    static string Answer(string c, DateTime now)
    {
        string arg = c.Length > 4 ? c.Substring(3, c.Length - 4) : "";
        switch (c.Length > 3 ? c.Substring(1, 2) : c)
        {
            case "Sr": targetRa = int.Parse(arg) / 3600000.0; altAzTarget = false; return null;
            case "Sd": targetDec = int.Parse(arg) / 360000.0; altAzTarget = false; return null;
            case "Sz": targetAzi = int.Parse(arg) / 360000.0; altAzTarget = true; return null;
            case "Sa": targetAlt = int.Parse(arg) / 360000.0; altAzTarget = true; return null;
            case "MS": Goto(altAzTarget, altAzTarget ? targetAzi : targetRa, altAzTarget ? targetAlt : targetDec, false, false); return null;
            case "MH": Goto(false, Lst(now), lat >= 0 ? 90 : -90, false, true); return null;
            case "MP":
                if (arg == "1") Goto(altAzTarget, altAzTarget ? targetAzi : targetRa, altAzTarget ? targetAlt : targetDec, true, false);
                else parked = false;
                return null;
            case "CM":
                if (altAzTarget) SetPointing(targetAzi, targetAlt, now);
                else { ra = targetRa; dec = targetDec; }
                home = false;
                return null;
            case ":Q#": gotoActive = parking = homing = false; moving[0] = moving[1] = 0; pulseEnd[0] = pulseEnd[1] = DateTime.MinValue; return null;
            case "qR": moving[0] = 0; return null;
            case "qD": moving[1] = 0; return null;
            case "SR": speed = int.Parse(arg); return null;
            case "me": case "mw": case "mn": case "ms":
                double v = (c[2] == 'e' || c[2] == 'n' ? 1 : -1) * (speed == 9 && (model == 45 || model == 46) ? 1400 : Speeds[speed - 1]) / 240.0;
                moving[c[2] == 'e' || c[2] == 'w' ? 0 : 1] = v;
                return null;
            case "Mn": case "Ms": case "Me": case "Mw":
                int axis = c[2] == 'e' || c[2] == 'w' ? 0 : 1;
                pulseSign[axis] = c[2] == 'e' || c[2] == 'n' ? 1 : -1;
                pulseEnd[axis] = now.AddMilliseconds(int.Parse(arg));
                return null;
            case "RG": guide = int.Parse(arg); return null;
            case "AG": return guide.ToString("d3") + "#";
            case "ST": tracking = arg == "1"; return null;
            case "RT": trackRate = int.Parse(arg); return null;
            case "St": lat = int.Parse(arg) / 3600.0; return null;
            case "Sg": KeepHourAngle(now, () => lon = int.Parse(arg) / 3600.0); return null;
            case "Gt": return Arcseconds(lat);
            case "Gg": return Arcseconds(lon);
            case "SC": dateSet = arg; return null;
            case "SL":
                DateTime local = DateTime.ParseExact((dateSet ?? (now + clock).AddMinutes(timeZone + 60 * dst).ToString("yyMMdd")) + arg, "yyMMddHHmmss", CultureInfo.InvariantCulture);
                KeepHourAngle(now, () => clock = local.AddMinutes(-timeZone - 60 * dst) - now);
                dateSet = null;
                return null;
        }
        return null;
    }

    // A new clock or longitude moves the sidereal time, not the mount: it keeps its hour angle.
    static void KeepHourAngle(DateTime now, Action change)
    {
        double before = Lst(now);
        change();
        ra = Mod(ra + Lst(now) - before, 24);
    }

    static string Arcseconds(double degrees) => (degrees < 0 ? "-" : "+") + ((int)Math.Round(Math.Abs(degrees) * 3600)).ToString("d6") + "#";

    // Writes what changed; with check, also puts right a value that differed from the state at the last check too.
    static void Publish(bool check)
    {
        DateTime now = DateTime.UtcNow;
        AltAz(now, out double alt, out double azi);
        var state = new List<KeyValuePair<string, string>>();
        void Add(string name, object value) => state.Add(new KeyValuePair<string, string>(name, value.ToString()));
        Add("RA", (int)(ra * 3600000));
        Add("Dec", (int)(dec * 360000));
        Add("Alt", (int)(alt * 360000));
        Add("Azi", (int)(azi * 360000));
        if (check) Add("JD", JD(now + clock));
        Add("Lat", lat);
        Add("Lon", lon);
        Add("Tracking", tracking ? 1 : 0);
        Add("TrackingRate", trackRate);
        Add("Parked", parked ? 1 : 0);
        Add("Home", home ? 1 : 0);
        Add("Slewing", gotoActive || moving[0] != 0 || moving[1] != 0 ? 1 : 0);
        bool Changed(KeyValuePair<string, string> s) => !written.TryGetValue(s.Key, out string w) || w != s.Value;
        if (!check && !state.Skip(4).Any(Changed)) return;        // between checks, the position goes with a flag
        foreach (var s in state)
        {
            if (Changed(s)) { Write(s.Key, s.Value); stale.Remove(s.Key); }
            else if (check && profile.GetValue(Id, s.Key) != s.Value)
            {
                if (stale.Remove(s.Key)) Write(s.Key, s.Value); else stale.Add(s.Key);
            }
            else if (check) stale.Remove(s.Key);
        }
    }
}
