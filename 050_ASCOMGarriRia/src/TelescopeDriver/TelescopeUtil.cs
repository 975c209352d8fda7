/*
 * Converts between sidereal-rate multiples and degrees per second, range-checks coordinates, site
 * positions and pulse-guide durations, and checks connection strings. Every method is static and
 * keeps no state, so they can be called in any order.
 */
namespace ASCOM.GarriRia.TelescopeDriver
{
    public static class TelescopeUtil
    {
        /// <summary>
        /// Both conversions divide this by 3600. A rate of 2.0 becomes 2 × 15.041 / 3600 ≈
        /// 0.008356, and the reverse conversion maps that value back to 2.0.
        /// </summary>
        private const double SIDEREAL_TRACKING_RATE = 15.041;

        // Returns the rate of change of hour angle in degrees per second with the provided sidereal rate
        public static double ConvertSiderealRateToDegreePerSecond(double siderealRate)
        {
            return siderealRate * (SIDEREAL_TRACKING_RATE / 3600.0);
        }

        // Returns the sidereal rate with the provided rate of change of hour angle in degrees per second
        public static double ConvertDegreePerSecondToSiderealRate(double degreePerSecond)
        {
            return degreePerSecond / (SIDEREAL_TRACKING_RATE / 3600.0);
        }

        /// <summary>
        /// The bounds in these checks are inclusive, so 24 for right ascension, 360 for azimuth and
        /// ±90 for the poles all pass.
        /// </summary>
        public static bool IsValidateRightAscension(double ra)
        {
            return ra >= 0 && ra <= 24;
        }

        public static bool IsValidateDeclination(double dec)
        {
            return dec >= -90 && dec <= 90;
        }

        public static bool IsValidateAzimuth(double azimuth)
        {
            return azimuth >= 0 && azimuth <= 360;
        }

        public static bool IsValidateAltitude(double altitude)
        {
            return altitude >= -90 && altitude <= 90;
        }

        public static bool IsValidateLatitude(double latitude)
        {
            return latitude >= -90 && latitude <= 90;
        }

        public static bool IsValidateLongitude(double longitude)
        {
            return longitude >= -180 && longitude <= 180;
        }

        /// <summary>
        /// Accepts 10 through 10000 inclusive, so 9 and 10001 are rejected.
        /// </summary>
        public static bool IsValidPulseGuideDuration(int durarion)
        {
            return durarion >= 10 && durarion <= 10000;
        }

        private static bool IsValidationConnectionParameter(string ipAddress, string port)
        {
            int portNumber;

            // The port only has to parse as an int, and the address may be any form
            // IPAddress.TryParse accepts, IPv6 included.
            return int.TryParse(port, out portNumber) && System.Net.IPAddress.TryParse(ipAddress, out var _);
        }

        /// <summary>
        /// 文字列がIPv4形式かどうか判定します
        /// </summary>
        /// <param name="s">IPアドレスらしき文字列</param>
        /// <returns>IPv4であればTrue。そうでなければFalse</returns>
        public static bool IsValidIPv4(string s)
        {
            System.Net.IPAddress adr;
            if (!System.Net.IPAddress.TryParse(s, out adr))
            {
                return false;
            }

            // A string that parses as an IPv6 address still fails this family check.
            return adr.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork;
        }
    }
}
