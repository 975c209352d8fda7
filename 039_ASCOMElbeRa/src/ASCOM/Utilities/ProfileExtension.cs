using System;
using System.Linq;
using System.Globalization;

namespace ASCOM.Utilities
{
    /// <summary>
    /// Reads return the default when the stored text is missing or fails to parse.
    /// </summary>
    internal static class ProfileExtension
    {
        /// <summary>
        /// Retrieve a value from the profile given a device id and a value name, and provide a default if it doesn't exist.
        /// </summary>
        internal static bool GetValue(this Profile profile, string driverId, string name, bool defaultValue)
        {
            bool result;

            // bool.TryParse accepts "True"/"False" in any case, matching what WriteValue stores.
            if (bool.TryParse(profile.GetValue(driverId, name), out result)) { return result; }

            return defaultValue;
        }

        /// <summary>
        /// Retrieve a value from the profile given a device id and a value name, and provide a default if it doesn't exist.
        /// </summary>
        internal static int GetValue(this Profile profile, string driverId, string name, int defaultValue)
        {
            int result;

            if (int.TryParse(profile.GetValue(driverId, name), out result)) { return result; }

            return defaultValue;
        }

        /// <summary>
        /// Retrieve a value from the profile given a device id and a value name, and provide a default if it doesn't exist.
        /// </summary>
        internal static double GetValue(this Profile profile, string driverId, string name, double defaultValue)
        {
            double result;

            // Invariant culture matches WriteValue, so "1,234.5" reads as 1234.5 regardless of the
            // PC locale.
            if (double.TryParse(profile.GetValue(driverId, name), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out result)) { return result; }

            return defaultValue;

        }

        /// <summary>
        /// Retrieve a value from the profile given a device id and a value name, and provide a default if it doesn't exist.
        /// </summary>
        internal static TEnum GetValue<TEnum>(this Profile profile, string deviceId, string name, TEnum defaultValue) where TEnum : struct
        {
            // The struct constraint cannot restrict TEnum to enums, so this is checked at run
            // time.
            if (!typeof(TEnum).IsEnum) throw new ArgumentException("TEnum is not an enumeration type.");

            TEnum result;

            // Enum.TryParse here is case sensitive and also accepts numeric text such as "2".
            if (Enum.TryParse(profile.GetValue(deviceId, name), out result)) { return result; }

            return defaultValue;
        }


        /// <summary>
        /// Write a value in the profile given a device id and a value name.
        /// </summary>
        internal static void WriteValue(this Profile profile, string driverId, string name, bool value)
        {
            // Invariant culture keeps stored text the same on every locale so GetValue can parse
            // it back.
            profile.WriteValue(driverId, name, value.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Write a value in the profile given a device id and a value name.
        /// </summary>
        internal static void WriteValue(this Profile profile, string driverId, string name, int value)
        {
            profile.WriteValue(driverId, name, value.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Write a value in the profile given a device id and a value name.
        /// </summary>
        internal static void WriteValue(this Profile profile, string driverId, string name, double value)
        {
            profile.WriteValue(driverId, name, value.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Write a value in the profile given a device id and a value name.
        /// </summary>
        internal static void WriteValue<TEnum>(this Profile profile, string driverId, string name, TEnum value) where TEnum : struct
        {
            if (!typeof(TEnum).IsEnum) throw new ArgumentException("TEnum is not an enumeration type.");

            // Stores the enum name, which the enum GetValue parses back.
            profile.WriteValue(driverId, name, value.ToString());
        }
    }
}
