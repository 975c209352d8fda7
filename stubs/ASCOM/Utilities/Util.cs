// Stand-in for ASCOM.Utilities.Util (ASCOM Platform): angle and time conversions computed here.
// Only the members that the project's drivers call.
// Sexagesimal text: the sign comes first ("-"), degrees/hours are at least two digits, minutes and seconds
// two digits; values are rounded to the asked decimals before they are split, so 59.99" never shows as 60".
// Julian dates: JD = OLE automation date + 2415018.5. TimeZoneOffset is UTC minus local time, in hours.
using System;
using System.Collections;
using System.Globalization;
using System.Text.RegularExpressions;

namespace ASCOM.Utilities
{
    public class Util : IDisposable
    {
        /// <summary>The Platform level that this stand-in follows.</summary>
        public int MajorVersion => 6;
        public int MinorVersion => 6;
        public int ServicePack => 0;
        /// <summary>
        /// BuildNumber is the build part of this assembly's own version. It is not the build number
        /// of the installed Platform that the Platform's Util reports.
        /// </summary>
        public int BuildNumber => typeof(Util).Assembly.GetName().Version.Build;
        public string PlatformVersion => MajorVersion + "." + MinorVersion;

        /// <summary>
        /// IsMinimumRequiredVersion compares against the fixed 6.6 above: a request for 6.5 or any
        /// 5.x gives true, and one for 6.7 or 7.0 gives false, whatever Platform is installed. The
        /// Platform's Util checks against the version of the installed Platform instead.
        /// </summary>
        public bool IsMinimumRequiredVersion(int RequiredMajorVersion, int RequiredMinorVersion) =>
            MajorVersion > RequiredMajorVersion || (MajorVersion == RequiredMajorVersion && MinorVersion >= RequiredMinorVersion);

        public void WaitForMilliseconds(int Milliseconds)
        {
            if (Milliseconds > 0) System.Threading.Thread.Sleep(Milliseconds);
        }

        // ---- sexagesimal text to numbers ----

        /// <summary>"12:30:36", "-12° 30' 36.5\"", "+12*30" ... : the numbers in the text are degrees, minutes, seconds.</summary>
        public double DMSToDegrees(string DMS)
        {
            string s = (DMS ?? "").Trim();
            MatchCollection parts = Regex.Matches(s, @"\d+(?:[.,]\d+)?");
            double value = 0, scale = 1;
            for (int i = 0; i < parts.Count && i < 3; i++, scale *= 60)
                value += double.Parse(parts[i].Value.Replace(',', '.'), CultureInfo.InvariantCulture) / scale;
            int firstDigit = parts.Count > 0 ? parts[0].Index : s.Length;
            bool negative = s.Substring(0, firstDigit).Contains("-") || Regex.IsMatch(s, @"[SsWw]\s*$");
            return negative ? -value : value;
        }

        public double HMSToHours(string HMS) => DMSToDegrees(HMS);

        public double HMSToDegrees(string HMS) => DMSToDegrees(HMS) * 15.0;

        // ---- numbers to sexagesimal text ----

        static string Sexagesimal(double value, string d1, string d2, string d3, int decimals, bool withSeconds)
        {
            if (decimals < 0) decimals = 0;
            string sign = value < 0 ? "-" : "";
            double units = Math.Abs(value) * (withSeconds ? 3600 : 60);
            units = Math.Round(units, decimals, MidpointRounding.AwayFromZero);
            string fmt = decimals > 0 ? "00." + new string('0', decimals) : "00";
            if (withSeconds)
            {
                long whole = (long)Math.Floor(units);
                double sec = units - (whole - whole % 60);
                long min = whole / 60 % 60, deg = whole / 3600;
                return sign + deg.ToString("00") + d1 + min.ToString("00") + d2 + sec.ToString(fmt, CultureInfo.InvariantCulture) + d3;
            }
            long wholeMin = (long)Math.Floor(units);
            double m = units - (wholeMin - wholeMin % 60);
            return sign + (wholeMin / 60).ToString("00") + d1 + m.ToString(fmt, CultureInfo.InvariantCulture) + d2;
        }

        public string DegreesToDMS(double Degrees) => DegreesToDMS(Degrees, "° ", "' ", "\"", 0);
        public string DegreesToDMS(double Degrees, string DegDelim) => DegreesToDMS(Degrees, DegDelim, "' ", "\"", 0);
        public string DegreesToDMS(double Degrees, string DegDelim, string MinDelim) => DegreesToDMS(Degrees, DegDelim, MinDelim, "\"", 0);
        public string DegreesToDMS(double Degrees, string DegDelim, string MinDelim, string SecDelim) => DegreesToDMS(Degrees, DegDelim, MinDelim, SecDelim, 0);
        public string DegreesToDMS(double Degrees, string DegDelim, string MinDelim, string SecDelim, int SecDecimalDigits) =>
            Sexagesimal(Degrees, DegDelim, MinDelim, SecDelim, SecDecimalDigits, true);

        public string DegreesToDM(double Degrees) => DegreesToDM(Degrees, "° ", "'", 0);
        public string DegreesToDM(double Degrees, string DegDelim) => DegreesToDM(Degrees, DegDelim, "'", 0);
        public string DegreesToDM(double Degrees, string DegDelim, string MinDelim) => DegreesToDM(Degrees, DegDelim, MinDelim, 0);
        public string DegreesToDM(double Degrees, string DegDelim, string MinDelim, int MinDecimalDigits) =>
            Sexagesimal(Degrees, DegDelim, MinDelim, null, MinDecimalDigits, false);

        public string HoursToHMS(double Hours) => HoursToHMS(Hours, ":", ":", "", 0);
        public string HoursToHMS(double Hours, string HrsDelim) => HoursToHMS(Hours, HrsDelim, ":", "", 0);
        public string HoursToHMS(double Hours, string HrsDelim, string MinDelim) => HoursToHMS(Hours, HrsDelim, MinDelim, "", 0);
        public string HoursToHMS(double Hours, string HrsDelim, string MinDelim, string SecDelim) => HoursToHMS(Hours, HrsDelim, MinDelim, SecDelim, 0);
        public string HoursToHMS(double Hours, string HrsDelim, string MinDelim, string SecDelim, int SecDecimalDigits) =>
            Sexagesimal(Hours, HrsDelim, MinDelim, SecDelim, SecDecimalDigits, true);

        public string HoursToHM(double Hours) => HoursToHM(Hours, ":", "", 0);
        public string HoursToHM(double Hours, string HrsDelim) => HoursToHM(Hours, HrsDelim, "", 0);
        public string HoursToHM(double Hours, string HrsDelim, string MinDelim) => HoursToHM(Hours, HrsDelim, MinDelim, 0);
        public string HoursToHM(double Hours, string HrsDelim, string MinDelim, int MinDecimalDigits) =>
            Sexagesimal(Hours, HrsDelim, MinDelim, null, MinDecimalDigits, false);

        public string DegreesToHMS(double Degrees, string HrsDelim, string MinDelim, string SecDelim, int SecDecimalDigits) =>
            HoursToHMS(Degrees / 15.0, HrsDelim, MinDelim, SecDelim, SecDecimalDigits);

        public string DegreesToHM(double Degrees, string HrsDelim, string MinDelim, int MinDecimalDigits) =>
            HoursToHM(Degrees / 15.0, HrsDelim, MinDelim, MinDecimalDigits);

        // ---- times ----

        const double OleToJulian = 2415018.5;

        public DateTime UTCDate => DateTime.UtcNow;

        public double JulianDate => DateUTCToJulian(DateTime.UtcNow);

        public double DateUTCToJulian(DateTime UTCDate) => UTCDate.ToOADate() + OleToJulian;

        public double DateLocalToJulian(DateTime LocalDate) => DateUTCToJulian(DateLocalToUTC(LocalDate));

        public DateTime DateJulianToUTC(double JD) => DateTime.SpecifyKind(DateTime.FromOADate(JD - OleToJulian), DateTimeKind.Utc);

        public DateTime DateJulianToLocal(double JD) => DateUTCToLocal(DateJulianToUTC(JD));

        public DateTime DateLocalToUTC(DateTime LocalDate) => TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(LocalDate, DateTimeKind.Local));

        public DateTime DateUTCToLocal(DateTime UTCDate) => DateTime.SpecifyKind(UTCDate, DateTimeKind.Utc).ToLocalTime();

        /// <summary>UTC minus local time, hours (positive west of Greenwich).</summary>
        public double TimeZoneOffset => -TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalHours;

        public string TimeZoneName => TimeZoneInfo.Local.IsDaylightSavingTime(DateTime.Now) ? TimeZoneInfo.Local.DaylightName : TimeZoneInfo.Local.StandardName;

        // ---- serial trace (for the Serial objects of this process) ----

        /// <summary>File that Serial traces into; "" when the trace is off.</summary>
        public string SerialTraceFile
        {
            get => Serial.TraceFile;
            set => Serial.TraceFile = value ?? "";
        }

        public bool SerialTrace
        {
            get => Serial.TraceFile != "";
            set => Serial.TraceFile = value ? (Serial.TraceFile != "" ? Serial.TraceFile : System.IO.Path.Combine(new TraceLogger().LogFilePath, "ASCOM.SerialTraceAuto.txt")) : "";
        }

        // ---- arrays for COM clients ----

        /// <summary>The same array with each element boxed in an object array of the same shape.</summary>
        public object ArrayToVariantArray(object SuppliedObject)
        {
            if (!(SuppliedObject is Array a)) throw new Exceptions.InvalidValueException("ArrayToVariantArray: not an array");
            var lengths = new int[a.Rank];
            for (int i = 0; i < a.Rank; i++) lengths[i] = a.GetLength(i);
            Array result = Array.CreateInstance(typeof(object), lengths);
            Array.Copy(a, result, a.Length);
            return result;
        }

        public ArrayList ToIntegerCollection(int[] integerArray) => new ArrayList(integerArray ?? new int[0]);

        public ArrayList ToStringCollection(string[] stringArray) => new ArrayList(stringArray ?? new string[0]);

        public void Dispose() { }
    }
}
