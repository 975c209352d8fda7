// Stand-in for the ASCOM Platform Transform class: the members the drivers call.
// J2000 <-> date by IAU 1976 precession, local sidereal time from IAU 1982 GMST plus the equation of the equinoxes,
// and the equatorial <-> horizon rotation at the site, all for the current time on each read.
// Nutation, aberration, light deflection and diurnal parallax are a plain pass-through: topocentric and apparent
// coordinates are the precessed ones. Refraction is not applied; elevation and temperature are only held.
using System;

namespace ASCOM.Astrometry.Transform
{
    public class Transform : IDisposable
    {
        enum Given { None, J2000, Topocentric, AzimuthElevation }
        Given given = Given.None;
        double raIn, decIn, azIn, elIn;
        double raJ2000, decJ2000, raTopo, decTopo, azimuth, elevation;

        public double SiteLatitude { get; set; }
        public double SiteLongitude { get; set; }
        public double SiteElevation { get; set; }
        public double SiteTemperature { get; set; }

        public void SetJ2000(double RA, double DEC) { given = Given.J2000; raIn = RA; decIn = DEC; }
        public void SetTopocentric(double RA, double DEC) { given = Given.Topocentric; raIn = RA; decIn = DEC; }
        public void SetApparent(double RA, double DEC) { SetTopocentric(RA, DEC); }
        public void SetAzimuthElevation(double Azimuth, double Elevation) { given = Given.AzimuthElevation; azIn = Azimuth; elIn = Elevation; }

        public double RAJ2000 { get { Compute(); return raJ2000; } }
        public double DecJ2000 { get { Compute(); return decJ2000; } }
        public double RATopocentric { get { Compute(); return raTopo; } }
        public double DECTopocentric { get { Compute(); return decTopo; } }
        public double AzimuthTopocentric { get { Compute(); return azimuth; } }
        public double ElevationTopocentric { get { Compute(); return elevation; } }

        void Compute()
        {
            double jdUtc = AstroMath.JulianDate(DateTime.UtcNow), deltaT = AstroMath.DeltaT(jdUtc), jdTT = jdUtc + deltaT / 86400.0;
            double lst = AstroMath.Wrap(AstroMath.SiderealTime(jdUtc, deltaT, true) + SiteLongitude / 15.0, 24.0);
            switch (given)
            {
                case Given.J2000:
                    raJ2000 = raTopo = raIn; decJ2000 = decTopo = decIn;
                    AstroMath.Precess(ref raTopo, ref decTopo, jdTT, true);
                    AstroMath.EquatorialToHorizon(lst - raTopo, decTopo, SiteLatitude, out azimuth, out elevation);
                    break;
                case Given.Topocentric:
                    raJ2000 = raTopo = raIn; decJ2000 = decTopo = decIn;
                    AstroMath.Precess(ref raJ2000, ref decJ2000, jdTT, false);
                    AstroMath.EquatorialToHorizon(lst - raTopo, decTopo, SiteLatitude, out azimuth, out elevation);
                    break;
                case Given.AzimuthElevation:
                    azimuth = azIn; elevation = elIn;
                    double ha;
                    AstroMath.HorizonToEquatorial(azIn, elIn, SiteLatitude, out ha, out decTopo);
                    raTopo = AstroMath.Wrap(lst - ha, 24.0);
                    raJ2000 = raTopo; decJ2000 = decTopo;
                    AstroMath.Precess(ref raJ2000, ref decJ2000, jdTT, false);
                    break;
            }
        }

        public void Dispose() { }
    }
}
