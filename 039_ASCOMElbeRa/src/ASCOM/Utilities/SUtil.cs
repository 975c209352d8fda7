/*
 * Exposes the members of the ASCOM Util object as static members, so callers need no Util instance
 * of their own. Every member forwards straight to one Util object, created when the class is first
 * used. No member adds checks or changes arguments or results, so null or malformed input and any
 * exceptions reach the caller exactly as Util handles them. The shared object also holds state:
 * SerialTrace and SerialTraceFile set properties on it, so a change made through one caller is
 * seen by every other caller in the process.
 */
using System;
using System.Collections;

namespace ASCOM.Utilities
{
    internal class SUtil
    {
        /// <summary>
        /// Created by the static initializer before any member runs and never replaced, so every
        /// forwarding member below shares this one instance and any state set on it.
        /// </summary>
        private static readonly Util util = new Util();
        internal static object ArrayToVariantArray(object SuppliedObject) { return util.ArrayToVariantArray(SuppliedObject); }
        internal static int BuildNumber { get { return util.BuildNumber; } }
        internal static double DMSToDegrees(string DMS) { return util.DMSToDegrees(DMS); }
        /// <summary>
        /// Julian dates are plain doubles, so the Local and UTC variants cannot catch a mixed-up
        /// input; only the method name decides how the time zone is applied.
        /// </summary>
        internal static DateTime DateJulianToLocal(double JD) { return util.DateJulianToLocal(JD); }
        internal static DateTime DateJulianToUTC(double JD) { return util.DateJulianToUTC(JD); }
        internal static double DateLocalToJulian(DateTime LocalDate) { return util.DateLocalToJulian(LocalDate); }
        internal static DateTime DateLocalToUTC(DateTime LocalDate) { return util.DateLocalToUTC(LocalDate); }
        internal static double DateUTCToJulian(DateTime UTCDate) { return util.DateUTCToJulian(UTCDate); }
        internal static DateTime DateUTCToLocal(DateTime UTCDate) { return util.DateUTCToLocal(UTCDate); }
        internal static string DegreesToDM(double Degrees, string DegDelim, string MinDelim, int MinDecimalDigits) { return util.DegreesToDM(Degrees, DegDelim, MinDelim, MinDecimalDigits); }
        /// <summary>
        /// These overloads differ only in how many delimiters and how much seconds precision the
        /// caller fixes; the shorter ones leave the rest to Util's defaults.
        /// </summary>
        internal static string DegreesToDMS(double Degrees) { return util.DegreesToDMS(Degrees); }
        internal static string DegreesToDMS(double Degrees, string DegDelim) { return util.DegreesToDMS(Degrees, DegDelim); }
        internal static string DegreesToDMS(double Degrees, string DegDelim, string MinDelim) { return util.DegreesToDMS(Degrees, DegDelim, MinDelim); }
        internal static string DegreesToDMS(double Degrees, string DegDelim, string MinDelim, string SecDelim) { return util.DegreesToDMS(Degrees, DegDelim, MinDelim, SecDelim); }
        internal static string DegreesToDMS(double Degrees, string DegDelim, string MinDelim, string SecDelim, int SecDecimalDigits) { return util.DegreesToDMS(Degrees, DegDelim, MinDelim, SecDelim, SecDecimalDigits); }
        /// <summary>
        /// The degree-based hour forms express an angle as hours by dividing by 15, so 180 degrees
        /// formats as 12 hours, unlike HoursToHM and HoursToHMS, which take hours directly.
        /// </summary>
        internal static string DegreesToHM(double Degrees, string HrsDelim, string MinDelim, int MinDecimalDigits) { return util.DegreesToHM(Degrees, HrsDelim, MinDelim, MinDecimalDigits); }
        internal static string DegreesToHMS(double Degrees, string HrsDelim, string MinDelim, string SecDelim, int SecDecimalDigits) { return util.DegreesToHMS(Degrees, HrsDelim, MinDelim, SecDelim, SecDecimalDigits); }
        /// <summary>
        /// For the same string, HMSToDegrees returns fifteen times what HMSToHours returns;
        /// "06:00:00" gives 90 and 6.
        /// </summary>
        internal static double HMSToDegrees(string HMS) { return util.HMSToDegrees(HMS); }
        internal static double HMSToHours(string HMS) { return util.HMSToHours(HMS); }
        internal static string HoursToHM(double Hours, string HrsDelim, string MinDelim, int MinDecimalDigits) { return util.HoursToHM(Hours, HrsDelim, MinDelim, MinDecimalDigits); }
        internal static string HoursToHMS(double Hours) { return util.HoursToHMS(Hours); }
        internal static string HoursToHMS(double Hours, string HrsDelim, string MinDelim, string SecDelim, int SecDecimalDigits) { return util.HoursToHMS(Hours, HrsDelim, MinDelim, SecDelim, SecDecimalDigits); }
        internal static bool IsMinimumRequiredVersion(int RequiredMajorVersion, int RequiredMinorVersion) { return util.IsMinimumRequiredVersion(RequiredMajorVersion, RequiredMinorVersion); }
        /// <summary>
        /// Reads the current clock on each access, so two reads can differ.
        /// </summary>
        internal static double JulianDate { get { return util.JulianDate; } }
        internal static int MajorVersion { get { return util.MajorVersion; } }
        internal static int MinorVersion { get { return util.MinorVersion; } }
        internal static string PlatformVersion { get { return util.PlatformVersion; } }
        /// <summary>
        /// Setting either property writes to the single shared Util, so this affects serial tracing
        /// for every user of this class.
        /// </summary>
        internal static bool SerialTrace { get { return util.SerialTrace; } set { util.SerialTrace = value; } }
        internal static string SerialTraceFile { get { return util.SerialTraceFile; } set { util.SerialTraceFile = value; } }
        internal static int ServicePack { get { return util.ServicePack; } }
        internal static string TimeZoneName { get { return util.TimeZoneName; } }
        internal static double TimeZoneOffset { get { return util.TimeZoneOffset; } }
        internal static ArrayList ToIntegerCollection(int[] integerArray) { return util.ToIntegerCollection(integerArray); }
        internal static ArrayList ToStringCollection(string[] stringArray) { return util.ToStringCollection(stringArray); }
        internal static DateTime UTCDate { get { return util.UTCDate; } }
        /// <summary>
        /// Returns only after the given number of milliseconds has passed.
        /// </summary>
        internal static void WaitForMilliseconds(int Milliseconds) { util.WaitForMilliseconds(Milliseconds); }
    }
}
