// Stand-in for the ASCOM Platform NOVAS 3.1 class: the members the drivers call (Greenwich sidereal time and Delta T)
// and the enumerations they pass. Sidereal time is IAU 1982 GMST plus, for apparent time, the equation of the
// equinoxes from the main nutation terms; the equinox- and CIO-based methods and both accuracies give that same value.
using System;

namespace ASCOM.Astrometry
{
    public enum GstType { GreenwichMeanSiderealTime = 0, GreenwichApparentSiderealTime = 1, gstApparent = GreenwichApparentSiderealTime }
    public enum Method { CIOBased = 0, EquinoxBased = 1 }
    public enum Accuracy { Full = 0, Reduced = 1 }
}

namespace ASCOM.Astrometry.NOVAS
{
    public class NOVAS31 : IDisposable
    {
        // Greenwich sidereal time in hours for the UT1 Julian date jdHigh + jdLow; deltaT (seconds) gives TT for nutation.
        public short SiderealTime(double JdHigh, double JdLow, double DeltaT, GstType GstType, Method Method, Accuracy Accuracy, ref double Gst)
        {
            Gst = AstroMath.SiderealTime(JdHigh + JdLow, DeltaT, GstType == GstType.GreenwichApparentSiderealTime);
            return 0;
        }

        // TT - UT1 in seconds for a Julian date.
        public double DeltaT(double Tjd) { return AstroMath.DeltaT(Tjd); }

        public void Dispose() { }
    }
}
