// Stand-in for the ASCOM Platform astrometry: the shared formulas behind AstroUtils, Transform and NOVAS31.
// Julian dates, Delta T (leap seconds since 2017, else the Espenak-Meeus polynomial), Greenwich mean sidereal time (IAU 1982), the equation of
// the equinoxes from the four main nutation terms, IAU 1976 precession and the equatorial <-> horizon rotation.
using System;

namespace ASCOM.Astrometry
{
    internal static class AstroMath
    {
        internal const double J2000 = 2451545.0;
        const double D2R = Math.PI / 180.0;

        internal static double JulianDate(DateTime utc) { return utc.ToOADate() + 2415018.5; }

        // TT - UT1 in seconds: from 2017 (the last leap second) TT - UTC = 32.184 + 37 s with UT1 taken as UTC;
        // before that NASA's polynomial for 2005-2050, the long-term parabola outside it.
        internal static double DeltaT(double jd)
        {
            double y = 2000.0 + (jd - J2000) / 365.25;
            if (y >= 2017.0 && y < 2050.0) return 69.184;
            if (y >= 2005.0 && y < 2050.0) { double t = y - 2000.0; return 62.92 + 0.32217 * t + 0.005589 * t * t; }
            double u = (y - 1820.0) / 100.0;
            return -20.0 + 32.0 * u * u;
        }

        // Greenwich sidereal time in hours (0..24) for a UT1 Julian date; apparent adds the equation of the equinoxes.
        internal static double SiderealTime(double jdUt1, double deltaT, bool apparent)
        {
            double d = jdUt1 - J2000, t = d / 36525.0;
            double deg = 280.46061837 + 360.98564736629 * d + 0.000387933 * t * t - t * t * t / 38710000.0;
            if (apparent)
            {
                t += deltaT / 86400.0 / 36525.0; // nutation goes by TT
                double om = (125.04452 - 1934.136261 * t) * D2R, l = (280.4665 + 36000.7698 * t) * D2R, lm = (218.3165 + 481267.8813 * t) * D2R;
                double dpsi = -17.20 * Math.Sin(om) - 1.32 * Math.Sin(2 * l) - 0.23 * Math.Sin(2 * lm) + 0.21 * Math.Sin(2 * om); // arcsec
                double eps = (23.4392911 - 0.0130042 * t) * D2R;
                deg += dpsi * Math.Cos(eps) / 3600.0;
            }
            return Wrap(deg / 15.0, 24.0);
        }

        internal static double Wrap(double value, double span) { value %= span; return value < 0 ? value + span : value; }

        // IAU 1976 precession of RA (hours) / Dec (degrees) from J2000 to the TT date jdTT, or back when toDate is false.
        internal static void Precess(ref double ra, ref double dec, double jdTT, bool toDate)
        {
            double t = (jdTT - J2000) / 36525.0, s = D2R / 3600.0;
            double zeta = (2306.2181 + (0.30188 + 0.017998 * t) * t) * t * s;
            double z = (2306.2181 + (1.09468 + 0.018203 * t) * t) * t * s;
            double theta = (2004.3109 - (0.42665 + 0.041833 * t) * t) * t * s;
            double cz = Math.Cos(zeta), sz = Math.Sin(zeta), cZ = Math.Cos(z), sZ = Math.Sin(z), ct = Math.Cos(theta), st = Math.Sin(theta);
            // P = R3(-z) R2(theta) R3(-zeta); going back uses its transpose.
            double[,] p = {
                { cZ * ct * cz - sZ * sz, -cZ * ct * sz - sZ * cz, -cZ * st },
                { sZ * ct * cz + cZ * sz, -sZ * ct * sz + cZ * cz, -sZ * st },
                { st * cz, -st * sz, ct } };
            double a = ra * 15.0 * D2R, d = dec * D2R;
            double[] v = { Math.Cos(d) * Math.Cos(a), Math.Cos(d) * Math.Sin(a), Math.Sin(d) }, w = new double[3];
            for (int i = 0; i < 3; i++)
                for (int j = 0; j < 3; j++)
                    w[i] += (toDate ? p[i, j] : p[j, i]) * v[j];
            ra = Wrap(Math.Atan2(w[1], w[0]) / D2R / 15.0, 24.0);
            dec = Math.Asin(Math.Max(-1.0, Math.Min(1.0, w[2]))) / D2R;
        }

        // Hour angle (hours) and declination (degrees) to azimuth (from north through east) and altitude, in degrees.
        // The same rotation takes azimuth/altitude back to hour angle/declination (with az = -ha reading).
        internal static void EquatorialToHorizon(double ha, double dec, double latitude, out double azimuth, out double altitude)
        {
            double h = ha * 15.0 * D2R, d = dec * D2R, f = latitude * D2R;
            altitude = Math.Asin(Math.Max(-1.0, Math.Min(1.0, Math.Sin(f) * Math.Sin(d) + Math.Cos(f) * Math.Cos(d) * Math.Cos(h)))) / D2R;
            azimuth = Wrap(Math.Atan2(-Math.Cos(d) * Math.Sin(h), Math.Sin(d) * Math.Cos(f) - Math.Cos(d) * Math.Cos(h) * Math.Sin(f)) / D2R, 360.0);
        }

        internal static void HorizonToEquatorial(double azimuth, double altitude, double latitude, out double ha, out double dec)
        {
            double hourDeg;
            EquatorialToHorizon(azimuth / 15.0, altitude, latitude, out hourDeg, out dec); // the rotation is its own inverse
            ha = hourDeg / 15.0;
        }
    }
}
