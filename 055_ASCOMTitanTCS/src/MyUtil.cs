using System;
using System.Diagnostics;
using System.Globalization;
using System.Net;
using System.Text.RegularExpressions;

namespace ASCOM.TitanTCS
{
    /// <summary>
    /// Checks of the link settings and readings of the mount's sexagesimal replies.
    /// </summary>
    public static class MyUtil
    {
        /// <summary>Serial speed used when the setting is "Default".</summary>
        public const int DefaultBps = 9600;

        public static LogType LogTypeFromString(string s)
        {
            LogType type;
            if (Enum.TryParse(s, true, out type) && Enum.IsDefined(typeof(LogType), type))
            {
                return type;
            }
            return LogType.Full;
        }

        /// <summary>
        /// True when the link can be tried: a Wi-Fi link needs a dotted IPv4 address; a serial link needs a
        /// port name and a speed that is "Default" or a positive number, which goes to bps.
        /// </summary>
        public static bool CheckConfig(bool wifi, string ip, string port, string speed, ref int bps)
        {
            if (wifi)
            {
                IPAddress address;
                return ip != null && ip.Split('.').Length == 4 && IPAddress.TryParse(ip, out address);
            }

            if (string.IsNullOrWhiteSpace(port))
            {
                return false;
            }
            if (string.Equals(speed, "Default", StringComparison.OrdinalIgnoreCase))
            {
                bps = DefaultBps;
                return true;
            }
            int n;
            if (int.TryParse(speed, NumberStyles.None, CultureInfo.InvariantCulture, out n) && n > 0)
            {
                bps = n;
                return true;
            }
            return false;
        }

        /// <summary>"sDD*MM:SS" (or "sDD*MM") to arc-seconds.</summary>
        public static int GetDecVal_DMS(string s, ref bool success)
        {
            return Sexagesimal(s, ref success);
        }

        /// <summary>"HH:MM:SS" (or "HH:MM.T") to seconds of time.</summary>
        public static int GetRaVal_HMS(string s, ref bool success)
        {
            return Sexagesimal(s, ref success);
        }

        /// <summary>"sDDD*MM" (or "sDDD*MM:SS") to arc-seconds.</summary>
        public static int GetDegreeFromString(string s, ref bool success)
        {
            return Sexagesimal(s, ref success);
        }

        // A sign, then up to three numbers (units, minutes, seconds) between any separators; a part may
        // carry decimals ("12:30.5" is 12 h 30.5 min).
        static readonly Regex sexagesimal = new Regex(@"^\s*([+-]?)\s*(\d+(?:\.\d+)?)(?:[^\d+-]+(\d+(?:\.\d+)?))?(?:[^\d+-]+(\d+(?:\.\d+)?))?\s*$");

        static int Sexagesimal(string s, ref bool success)
        {
            success = false;
            Match m = sexagesimal.Match(s ?? "");
            if (!m.Success)
            {
                return 0;
            }

            double value = 0.0;
            for (int i = 2; i <= 4; i++)
            {
                if (m.Groups[i].Success)
                {
                    value += double.Parse(m.Groups[i].Value, CultureInfo.InvariantCulture) * 3600.0 / Math.Pow(60.0, i - 2);
                }
            }
            success = true;
            return (int)Math.Round(m.Groups[1].Value == "-" ? -value : value);
        }
    }

    /// <summary>
    /// Milliseconds since creation (ms), and since the last lap read (ms2).
    /// </summary>
    public class ElapseTick
    {
        readonly Stopwatch sw = Stopwatch.StartNew();
        long lap;

        public long ms
        {
            get { return sw.ElapsedMilliseconds; }
        }

        public long ms2
        {
            get
            {
                long now = sw.ElapsedMilliseconds;
                long d = now - lap;
                lap = now;
                return d;
            }
        }
    }
}
