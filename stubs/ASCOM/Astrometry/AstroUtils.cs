// Stand-in for the ASCOM Platform AstroUtils class: the range conditioning that the drivers call.
using System;

namespace ASCOM.Astrometry.AstroUtils
{
    public class AstroUtils : IDisposable
    {
        // Brings value into the range lower..upper by whole multiples of (upper - lower); the flags say whether each
        // end belongs to the range (e.g. 0, true, 360, false gives 0 <= value < 360).
        public double Range(double value, double lowerBound, bool lowerEqual, double upperBound, bool upperEqual)
        {
            bool aboveLower = lowerEqual ? value >= lowerBound : value > lowerBound;
            bool belowUpper = upperEqual ? value <= upperBound : value < upperBound;
            if (aboveLower && belowUpper) return value;
            double span = upperBound - lowerBound;
            value = lowerBound + AstroMath.Wrap(value - lowerBound, span);
            if (value == lowerBound && !lowerEqual) value = upperBound;
            return value;
        }

        // Right ascension into 0 <= ra < 24 hours.
        public double ConditionRA(double RA) { return Range(RA, 0.0, true, 24.0, false); }

        // Hour angle into -12 <= ha <= +12 hours.
        public double ConditionHA(double HA) { return Range(HA, -12.0, true, 12.0, true); }

        public void Dispose() { }
    }
}
