// Stand-in mount behind the TitanTCS server stand-in (not the hardware): a German equatorial mount that answers
// the LX200-style commands of the 055 driver from a small state: where it points (moving to a goto target or its
// park position at the slew speed, moved on an axis at a rate, nudged by guide pulses, drifting when it does not
// track at the sidereal rate), parked, tracking and its rate, the pier side (flipped for a target east of the
// meridian), the site and the clock (sidereal time from them).
// A packet may hold several commands ("#:Sr 05:30:00#:Sd +20*00:00#:MS#"); the replies are joined. It starts
// parked at hour angle 6 h, Dec +90, on a site at N 35, E 7 (":Gg#" gives 353*00:00, west positive).
using System;
using System.Globalization;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using ASCOM.TitanTCS;

namespace TitanTCSServer
{
    class Mount
    {
        const string Hms = "{0:00}:{1:00}:{2:00}", Dms = "{0:00}*{1:00}:{2:00}", Dddms = "{0:000}*{1:00}:{2:00}";
        const double SlewSpeed = 10.0;                // degrees a second on each axis
        const double Sidereal = 15.0410686 / 3600;    // degrees a second
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        double ra, dec, goalRa, goalDec;              // hours, degrees
        double targetRa, targetDec, targetAz, targetAlt;
        bool targetIsAltAz, slewing, tracking, flipped;
        int parking = 99;                             // 0 unparked, 1 on the way to park, 99 parked
        double parkHa = 6, parkDec = 90;
        double rate = 1.0, guideRate = 0.5;           // times the sidereal rate
        double moveRa, moveDec;                       // times the sidereal rate, from ":Me*" ... ":Ms*"
        DateTime guideRaEnd, guideDecEnd;
        int guideRaDir, guideDecDir;
        double latitude = 35.0, longitude = 353.0;    // longitude west positive, 0..360
        double timeZone;                              // hours from local time to UTC
        TimeSpan clockOffset;
        DateTime last = DateTime.UtcNow;
        readonly MemoryMappedViewAccessor view;

        public Mount(string port)
        {
            ra = Wrap(Lst() - parkHa, 24);
            dec = parkDec;
            FileStream fs = new FileStream(ShareMem.FileName(port), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            fs.SetLength(ShareMem.Size);
            MemoryMappedFile map = MemoryMappedFile.CreateFromFile(fs, null, ShareMem.Size, MemoryMappedFileAccess.ReadWrite, null, HandleInheritability.None, false);
            view = map.CreateViewAccessor(0, ShareMem.Size);
        }

        DateTime Clock => DateTime.UtcNow + clockOffset;

        double Lst()
        {
            double jd = Clock.ToOADate() + 2415018.5;
            return Wrap(18.697374558 + 24.06570982441908 * (jd - 2451545.0) - longitude / 15.0, 24);
        }

        double Ha(double r) => Wrap(Lst() - r + 12, 24) - 12;

        static double Wrap(double v, double range) => ((v % range) + range) % range;

        void Update()
        {
            DateTime now = DateTime.UtcNow, before = last;
            double dt = (now - last).TotalSeconds;
            last = now;
            if (slewing)
            {
                if (parking == 1) goalRa = Wrap(Lst() - parkHa, 24);
                double dRa = Wrap(goalRa - ra + 12, 24) - 12, stepRa = SlewSpeed / 15 * dt;
                ra = Math.Abs(dRa) <= stepRa ? goalRa : ra + Math.Sign(dRa) * stepRa;
                double dDec = goalDec - dec, stepDec = SlewSpeed * dt;
                dec = Math.Abs(dDec) <= stepDec ? goalDec : dec + Math.Sign(dDec) * stepDec;
                if (ra == goalRa && dec == goalDec)
                {
                    slewing = false;
                    if (parking == 1)
                    {
                        parking = 99;
                        tracking = false;
                        Program.Trace("parked");
                    }
                }
            }
            else
            {
                // The sky turns under a mount that does not follow it at the sidereal rate.
                ra += (1 - (tracking ? rate : 0)) * dt * 1.0027379 / 3600;
                ra += moveRa * Sidereal * dt / 15;
                dec += moveDec * Sidereal * dt;
                ra += guideRaDir * guideRate * Sidereal * Overlap(before, now, guideRaEnd) / 15;
                dec += guideDecDir * guideRate * Sidereal * Overlap(before, now, guideDecEnd);
            }
            ra = Wrap(ra, 24);
            dec = Math.Max(-90, Math.Min(90, dec));
        }

        static double Overlap(DateTime from, DateTime to, DateTime end) =>
            Math.Max(0, Math.Min((to - from).TotalSeconds, (end - from).TotalSeconds));

        public void Publish()
        {
            lock (this)
            {
                Update();
                TcsInfo info = new TcsInfo();
                info.Init();
                info.mount.RA = ra;
                info.mount.DEC = dec;
                info.mount.GuideRate = guideRate;
                DateTime now = DateTime.UtcNow;
                double dRa = Wrap(goalRa - ra + 12, 24) - 12;
                info.mount.SpeedRA = slewing && dRa != 0 ? Math.Sign(dRa) * SlewSpeed / Sidereal
                    : (tracking ? rate : 0) + moveRa + (now < guideRaEnd ? guideRaDir * guideRate : 0);
                info.mount.SpeedDEC = slewing && goalDec != dec ? Math.Sign(goalDec - dec) * SlewSpeed / Sidereal
                    : moveDec + (now < guideDecEnd ? guideDecDir * guideRate : 0);
                info.mount.Parking = parking;
                info.mount.MountType = 0;
                info.mount.TrackingStop = tracking ? 0 : 1;
                info.mount.FlippedFlag = flipped;

                byte[] buffer = new byte[ShareMem.Size];
                GCHandle h = GCHandle.Alloc(buffer, GCHandleType.Pinned);
                try { Marshal.StructureToPtr(info, h.AddrOfPinnedObject(), false); }
                finally { h.Free(); }
                view.WriteArray(0, buffer, 0, buffer.Length);
            }
        }

        public string Execute(string text)
        {
            lock (this)
            {
                Update();
                StringBuilder reply = new StringBuilder();
                foreach (string part in text.Split('#'))
                {
                    string c = part.Trim().TrimStart(':').Trim();
                    if (c.Length > 0) reply.Append(Command(c));
                }
                return reply.ToString();
            }
        }

        string Command(string c)
        {
            double v;
            switch (c)
            {
                case "GR": return Sexagesimal(ra, Hms, false) + "#";
                case "GD": return Sexagesimal(dec, Dms, true) + "#";
                case "Gt": return Sexagesimal(latitude, Dms, true) + "#";
                case "Gg": return Sexagesimal(longitude, Dddms, false) + "#";
                case "GG": return timeZone.ToString("+0.0;-0.0", Inv) + "#";
                case "MS":
                    if (parking != 0) return "1Parked#";
                    GoTo();
                    return "0";
                case "CM":
                    if (parking != 0) return "Parked#";
                    Target(out ra, out dec);
                    flipped = Ha(ra) < 0;
                    Program.Trace("synced to " + Sexagesimal(ra, Hms, false) + " " + Sexagesimal(dec, Dms, true));
                    return "Coordinates matched#";
                case "Q":
                    slewing = false;
                    moveRa = moveDec = 0;
                    if (parking == 1) parking = 0;
                    return "";
                case "hP1":
                    if (parking == 0)
                    {
                        parking = 1;
                        goalRa = Wrap(Lst() - parkHa, 24);
                        goalDec = parkDec;
                        flipped = parkHa < 0;
                        slewing = true;
                        moveRa = moveDec = 0;
                    }
                    return "1";
                case "hP0":
                    if (parking != 0)
                    {
                        slewing = false;
                        parking = 0;
                        tracking = true;
                    }
                    return "1";
                case "hS":
                    parkHa = Ha(ra);
                    parkDec = dec;
                    return "1";
                case @"\t0":
                    tracking = parking == 0;
                    return "1";
                case @"\t1":
                    tracking = false;
                    return "1";
                case @"\T0": rate = 1.0; return "1";
                case @"\T1": rate = 0.99727; return "1";
                case @"\T2": rate = 0.9763; return "1";
            }

            string arg = c.Substring(2).Trim();
            switch (c.Substring(0, 2))
            {
                case "Sr":
                    if (!Parse(arg, out v) || v >= 24) return "0";
                    targetRa = v;
                    targetIsAltAz = false;
                    return "1";
                case "Sd":
                    if (!Parse(arg, out v) || Math.Abs(v) > 90) return "0";
                    targetDec = v;
                    targetIsAltAz = false;
                    return "1";
                case "Sz":
                    if (!Parse(arg, out v) || v > 360) return "0";
                    targetAz = v;
                    targetIsAltAz = true;
                    return "1";
                case "Sa":
                    if (!Parse(arg, out v) || Math.Abs(v) > 90) return "0";
                    targetAlt = v;
                    targetIsAltAz = true;
                    return "1";
                case "St":
                    if (!Parse(arg, out v) || Math.Abs(v) > 90) return "0";
                    latitude = v;
                    return "1";
                case "Sg":
                    if (!Parse(arg, out v) || v >= 360) return "0";
                    longitude = v;
                    return "1";
                case "SG":
                    if (!double.TryParse(arg, NumberStyles.Float, Inv, out v) || Math.Abs(v) > 14) return "0";
                    timeZone = v;
                    return "1";
                case "SC":
                    DateTime date;
                    if (!DateTime.TryParseExact(arg, "MM/dd/yy", Inv, DateTimeStyles.None, out date)) return "0";
                    SetLocal(new DateTime(2000 + date.Year % 100, date.Month, date.Day) + Local.TimeOfDay);
                    return "1";
                case "SL":
                    TimeSpan time;
                    if (!TimeSpan.TryParseExact(arg, @"hh\:mm\:ss", Inv, out time)) return "0";
                    SetLocal(Local.Date + time);
                    return "1";
                case "Mg":
                    int ms;
                    if (parking != 0 || arg.Length < 2 || !int.TryParse(arg.Substring(1), NumberStyles.None, Inv, out ms)) return "";
                    DateTime end = DateTime.UtcNow.AddMilliseconds(ms);
                    switch (arg[0])
                    {
                        case 'n': guideDecDir = 1; guideDecEnd = end; break;
                        case 's': guideDecDir = -1; guideDecEnd = end; break;
                        case 'e': guideRaDir = 1; guideRaEnd = end; break;
                        case 'w': guideRaDir = -1; guideRaEnd = end; break;
                    }
                    return "";
                case "Me": case "Mw": case "Mn": case "Ms":
                    if (parking != 0 || !arg.StartsWith("*") || !double.TryParse(arg.Substring(1), NumberStyles.Float, Inv, out v)) return "";
                    if (c[1] == 'e' || c[1] == 'w') moveRa = c[1] == 'e' ? v : -v;
                    else moveDec = c[1] == 'n' ? v : -v;
                    return "";
            }
            Program.Trace("unknown command " + c);
            return "";
        }

        DateTime Local => Clock.AddHours(-timeZone);

        void SetLocal(DateTime local)
        {
            clockOffset = local.AddHours(timeZone) - DateTime.UtcNow;
            Program.Trace("clock set: UTC " + Clock.ToString("yyyy-MM-dd HH:mm:ss", Inv));
        }

        void Target(out double r, out double d)
        {
            if (!targetIsAltAz)
            {
                r = targetRa;
                d = targetDec;
                return;
            }
            double az = targetAz * Math.PI / 180, alt = targetAlt * Math.PI / 180, lat = latitude * Math.PI / 180;
            d = Math.Asin(Math.Sin(alt) * Math.Sin(lat) + Math.Cos(alt) * Math.Cos(lat) * Math.Cos(az)) * 180 / Math.PI;
            double ha = Math.Atan2(-Math.Sin(az) * Math.Cos(alt), Math.Sin(alt) * Math.Cos(lat) - Math.Cos(alt) * Math.Sin(lat) * Math.Cos(az));
            r = Wrap(Lst() - ha * 12 / Math.PI, 24);
        }

        void GoTo()
        {
            Target(out goalRa, out goalDec);
            flipped = Ha(goalRa) < 0;
            slewing = true;
            moveRa = moveDec = 0;
            Program.Trace("slewing to " + Sexagesimal(goalRa, Hms, false) + " " + Sexagesimal(goalDec, Dms, true) + (flipped ? ", flipped" : ""));
        }

        static string Sexagesimal(double value, string format, bool signed)
        {
            long s = (long)Math.Round(Math.Abs(value) * 3600);
            string text = string.Format(Inv, format, s / 3600, s / 60 % 60, s % 60);
            return signed ? (value < 0 ? "-" : "+") + text : text;
        }

        /// <summary>Sign and up to three whole numbers between any separators: "05:30:00", "-20*30:15", "353*00.00".</summary>
        static bool Parse(string s, out double value)
        {
            value = 0;
            MatchCollection parts = Regex.Matches(s, @"\d+");
            if (parts.Count == 0 || parts.Count > 3) return false;
            for (int i = 0; i < parts.Count; i++)
                value += int.Parse(parts[i].Value, Inv) / Math.Pow(60, i);
            if (s.TrimStart().StartsWith("-")) value = -value;
            return true;
        }
    }
}
