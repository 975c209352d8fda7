using System.Globalization;

namespace ASCOM.Utilities
{
    /// <summary>
    /// The float reads and writes beside ProfileExtension's bool, int, double and enum ones; stored
    /// in the invariant culture like those.
    /// </summary>
    internal static class ProfileFloatExtension
    {
        /// <summary>
        /// Retrieve a value from the profile given a device id and a value name, and provide a default if it doesn't exist.
        /// </summary>
        internal static float GetValue(this Profile profile, string driverId, string name, float defaultValue)
        {
            float result;

            if (float.TryParse(profile.GetValue(driverId, name), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out result)) { return result; }

            return defaultValue;
        }

        /// <summary>
        /// Write a value in the profile given a device id and a value name.
        /// </summary>
        internal static void WriteValue(this Profile profile, string driverId, string name, float value)
        {
            profile.WriteValue(driverId, name, value.ToString("R", CultureInfo.InvariantCulture));
        }
    }
}
