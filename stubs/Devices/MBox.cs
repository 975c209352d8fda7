// Stand-in for the MBox weather box (not the hardware): twice a second it sends its readings as a "$PXDR,...*HH"
// sentence (pressure in Pa, temperature °C, humidity %, dew point °C, firmware), each with the calibration offsets
// it keeps added. It answers the calibration commands of the ASCOM.MBox driver (no line end): ":calget*" with its
// offsets as "$PCAL,P,<p>,T,<t>,H,<h>*HH" in tenths, ":calt,<n>*", ":calp,<n>*", ":calh,<n>*" (tenths) by keeping
// the offset and sending the same sentence. HH is the XOR of the characters between '$' and '*'; lines end "\r\n".
// The arguments are the readings it measures: degrees C, hPa, % humidity (default 21.5, 1013.25, 55).
//   socat pty,raw,echo=0,link=COM88 EXEC:"mono bin/Devices.exe mbox 21.5 1013.25 55"
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("mbox")]
    static class MBox
    {
        const string Firmware = "1.4";
        static double temperature = 21.5, pressure = 1013.25, humidity = 55;
        static int tempOffset, pressOffset, humOffset;      // tenths, as sent
        static readonly Stream output = Console.OpenStandardOutput();

        public static void Run(string[] args)
        {
            CultureInfo c = CultureInfo.InvariantCulture;
            if (args.Length > 0) temperature = double.Parse(args[0], c);
            if (args.Length > 1) pressure = double.Parse(args[1], c);
            if (args.Length > 2) humidity = double.Parse(args[2], c);
            new Thread(() => { for (;;) { Send(Readings()); Thread.Sleep(500); } }) { IsBackground = true }.Start();
            Text.Serve('*', command =>
            {
                string[] parts = command.TrimStart(':').TrimEnd('*').Split(',');
                int value = 0;
                if (parts.Length == 2 && !int.TryParse(parts[1], NumberStyles.Integer, c, out value)) return null;
                switch (parts[0])
                {
                    case "calget": break;
                    case "calt": tempOffset = value; break;
                    case "calp": pressOffset = value; break;
                    case "calh": humOffset = value; break;
                    default: return null;
                }
                Send(string.Format(c, "PCAL,P,{0},T,{1},H,{2}", pressOffset, tempOffset, humOffset));
                return null;
            });
        }

        // The calibrated readings; the dew point by the Magnus formula.
        static string Readings()
        {
            double t = temperature + tempOffset / 10.0, p = pressure + pressOffset / 10.0;
            double h = Math.Max(1, Math.Min(100, humidity + humOffset / 10.0));
            double g = Math.Log(h / 100) + 17.62 * t / (243.12 + t);
            return string.Format(CultureInfo.InvariantCulture, "PXDR,P,{0:0},P,0,C,{1:0.0},C,1,H,{2:0.0},P,2,C,{3:0.0},C,3,{4}",
                p * 100, t, h, 243.12 * g / (17.62 - g), Firmware);
        }

        static void Send(string body)
        {
            int sum = 0;
            foreach (char ch in body) sum ^= ch;
            byte[] bytes = Encoding.ASCII.GetBytes("$" + body + "*" + sum.ToString("X2") + "\r\n");
            lock (output)
            {
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            }
        }
    }
}
