// The sky arithmetic that the stand-in mounts share: values wrapped and stepped, the local sidereal time, the
// horizon, and the sexagesimal texts of LX200-style mounts.
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace Devices
{
    static class Sky
    {
        public static double Mod(double v, double m) => (v % m + m) % m;

        public static double Toward(double from, double to, double step) => Math.Abs(to - from) <= step ? to : from + Math.Sign(to - from) * step;

        // The local sidereal time in hours at a longitude in degrees, east positive.
        public static double Lst(DateTime utc, double longitude) =>
            Mod(18.697374558 + 24.06570982441908 * (utc - new DateTime(2000, 1, 1, 12, 0, 0)).TotalDays + longitude / 15, 24);

        // Altitude and azimuth (north through east) of an hour angle and declination at a latitude, in degrees.
        public static (double alt, double az) Horizon(double hourAngle, double decDeg, double latitude)
        {
            double h = hourAngle * Math.PI / 12, d = decDeg * Math.PI / 180, p = latitude * Math.PI / 180;
            double alt = Math.Asin(Math.Sin(p) * Math.Sin(d) + Math.Cos(p) * Math.Cos(d) * Math.Cos(h));
            double az = Math.Atan2(-Math.Cos(d) * Math.Sin(h), Math.Sin(d) * Math.Cos(p) - Math.Cos(d) * Math.Sin(p) * Math.Cos(h));
            return (alt * 180 / Math.PI, Mod(az * 180 / Math.PI, 360));
        }

        // Degrees as "sDD*MM" or "sDD*MM:SS", with the degree sign given.
        public static string Dms(double deg, int width, bool signed, bool seconds, char degree = '*')
        {
            long s = (long)Math.Round(Math.Abs(deg) * (seconds ? 3600 : 60)) * (seconds ? 1 : 60);
            return (deg < 0 ? "-" : signed ? "+" : "") + (s / 3600).ToString(new string('0', width)) + degree + (s / 60 % 60).ToString("00")
                + (seconds ? ":" + (s % 60).ToString("00") : "");
        }

        // Hours as "HH:MM:SS", or "HH:MM.T" without seconds.
        public static string Hms(double hours, bool seconds)
        {
            if (!seconds) return ((long)(hours * 600) / 600 % 24).ToString("00") + ":" + ((long)(hours * 600) / 10 % 60).ToString("00") + "." + (long)(hours * 600) % 10;
            long s = (long)Math.Round(hours * 3600) % 86400;
            return (s / 3600).ToString("00") + ":" + (s / 60 % 60).ToString("00") + ":" + (s % 60).ToString("00");
        }

        // The numbers of a sexagesimal text ("+45*30:00", "05:34:31", "+22ß00' 52\"") as one value.
        public static double Sexagesimal(string text)
        {
            MatchCollection parts = Regex.Matches(text, @"\d+(?:\.\d+)?");
            double value = 0, scale = 1;
            for (int i = 0; i < parts.Count && i < 3; i++, scale *= 60) value += double.Parse(parts[i].Value, CultureInfo.InvariantCulture) / scale;
            return text.TrimStart().StartsWith("-") ? -value : value;
        }
    }
}
