/*
 * Parses the controller's version text into three numbers and orders versions field by field, so
 * callers can test for a minimum firmware version with >= or <=.
 */
using System;
using System.Globalization;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Hand controller firmware version, major.minor.sub. The controller's text form is three hex
    /// pairs, so "042606" is 4.38.06; a trailing '#' is ignored.
    /// </summary>
    internal class HcVersion
    {
        internal int Major { get; private set; }
        internal int Minor { get; private set; }
        internal int Sub { get; private set; }

        internal HcVersion() { }

        internal HcVersion(int major, int minor, int sub)
        {
            Major = major;
            Minor = minor;
            Sub = sub;
        }

        internal HcVersion(string version)
            : this(Pair(version, 0), Pair(version, 2), Pair(version, 4)) { }

        static int Pair(string version, int index)
        {
            // Each pair is read as hex, so "042606" gives 0x04 = 4, 0x26 = 38 and 0x06 = 6. Only
            // the first six characters are read, and text shorter than that throws.
            return int.Parse(version.Substring(index, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Major decides first, then minor, then sub; for example, 4.38.06 against 4.39.00 is
        /// settled by 38 &lt; 39.
        /// </summary>
        static int Compare(HcVersion a, HcVersion b)
        {
            if (a.Major != b.Major) return a.Major.CompareTo(b.Major);
            if (a.Minor != b.Minor) return a.Minor.CompareTo(b.Minor);
            return a.Sub.CompareTo(b.Sub);
        }

        public static bool operator >=(HcVersion a, HcVersion b) { return Compare(a, b) >= 0; }

        public static bool operator <=(HcVersion a, HcVersion b) { return Compare(a, b) <= 0; }

        public override string ToString()
        {
            return string.Format("{0}.{1:00}.{2:00}", Major, Minor, Sub);
        }
    }
}
