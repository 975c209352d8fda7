using System;
using System.Globalization;
using System.Text;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Angle formats of the hand controller. An angle is a fraction of a full turn: six hex digits
    /// (24 bits, sent as "XXXXXX00"), or two raw bytes (16 bits) in protocol version 2. Angles read
    /// back are in -180..180, which the callers fold into their own ranges. A site coordinate is
    /// four bytes: degrees, minutes, seconds and a sign flag (1 = negative).
    /// </summary>
    internal static class ConvertSynScan
    {
        const double Turn = 0x1000000;

        internal static byte[] DegToHex(double deg)
        {
            deg %= 360.0;
            if (deg < 0.0) deg += 360.0;
            int val = (int)(deg * Turn / 360.0) & 0xffffff;
            return Encoding.ASCII.GetBytes(val.ToString("X6") + "00");
        }

        internal static double HexToDegB(byte[] hex, int first, int last)
        {
            string s = Encoding.ASCII.GetString(hex, first, last - first + 1);
            long val = long.Parse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return Bipolar(val * 360.0 / Math.Pow(16, s.Length));
        }

        internal static double ByteToDeg(byte[] buf, int first, int last)
        {
            long val = 0;
            for (int i = first; i <= last; i++) val = (val << 8) | buf[i];
            return Bipolar(val * 360.0 / Math.Pow(256, last - first + 1));
        }

        static double Bipolar(double deg)
        {
            return deg > 180.0 ? deg - 360.0 : deg;
        }

        internal static double DecodeDegrees(byte[] b, int index)
        {
            double d = b[index] + b[index + 1] / 60.0 + b[index + 2] / 3600.0;
            return b[index + 3] == 1 ? -d : d;
        }

        internal static byte[] EncodeDegrees(double deg)
        {
            while (deg < -180.0) deg += 360.0;
            while (deg > 180.0) deg -= 360.0;
            int s = (int)Math.Round(Math.Abs(deg) * 3600.0);
            return new byte[] { (byte)(s / 3600), (byte)(s / 60 % 60), (byte)(s % 60), (byte)(deg < 0.0 ? 1 : 0) };
        }
    }
}
