// Stand-in for the phone app behind 044's conversation engine (not the app, nor the mount it drives): a UDP service
// on port 11881 of a loopback address (default 127.0.0.1) that answers each request datagram "Cmd[,arg...]" with one
// reply datagram from a small mount state:
//   "Ok,Cmd[,value]", or "InvalidValue,Cmd" (value out of range or not a number), "InvalidOperation,Cmd" (a slew
//   while tracking is off), "Unimplemented,Cmd" (FindHome, SiteElevation), "Unknown,Cmd" (any other command).
// A command alone reads a value, with arguments sets it: Name (read only), Tracking (0/1), TrackingRate (0..2),
// SiteLatitude (-90..90), SlewSettleTime (0..32767), RightAscension, Declination, Slewing (read only);
// SlewToCoordinatesAsync,ra,dec starts a slew that reaches ra/dec in two seconds.
// drop=N leaves every Nth request unanswered, as a lost datagram.
//   mono bin/Devices.exe synscanapp [address] [drop=N]
using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Devices
{
    [Device("synscanapp")]
    static class SynScanApp
    {
        const double SlewSeconds = 2;
        static double ra = 6, dec = 45, fromRa, fromDec, latitude = 52.5;
        static bool tracking = true;
        static int rate, settle;
        static DateTime slewStart = DateTime.MinValue;

        public static void Run(string[] args)
        {
            string address = args.FirstOrDefault(a => !a.StartsWith("drop=")) ?? "127.0.0.1";
            int drop = args.Where(a => a.StartsWith("drop=")).Select(a => int.Parse(a.Substring(5))).FirstOrDefault();
            int count = 0;
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Parse(address), 11881)))
                while (true)
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    string request = Encoding.ASCII.GetString(udp.Receive(ref from));
                    if (drop > 0 && ++count % drop == 0) { Console.Error.WriteLine("<- " + request + "  (dropped)"); continue; }
                    string reply = Answer(request.Split(','));
                    Console.Error.WriteLine("<- " + request + "  -> " + reply);
                    byte[] bytes = Encoding.ASCII.GetBytes(reply);
                    udp.Send(bytes, bytes.Length, from);
                }
        }

        static string Answer(string[] r)
        {
            string cmd = r[0];
            double[] v = new double[r.Length - 1];
            for (int i = 1; i < r.Length; i++)
                if (!double.TryParse(r[i], NumberStyles.Float, CultureInfo.InvariantCulture, out v[i - 1])) return "InvalidValue," + cmd;
            double progress = Math.Min(1, (DateTime.Now - slewStart).TotalSeconds / SlewSeconds);
            switch (cmd + "/" + v.Length)
            {
                case "Name/0": return "Ok,Name,Phone App";
                case "RightAscension/0": return Ok(cmd, fromRa + (ra - fromRa) * progress);
                case "Declination/0": return Ok(cmd, fromDec + (dec - fromDec) * progress);
                case "Slewing/0": return Ok(cmd, progress < 1 ? 1 : 0);
                case "Tracking/0": return Ok(cmd, tracking ? 1 : 0);
                case "TrackingRate/0": return Ok(cmd, rate);
                case "SiteLatitude/0": return Ok(cmd, latitude);
                case "SlewSettleTime/0": return Ok(cmd, settle);
                case "Tracking/1": return Set(cmd, v[0] == 0 || v[0] == 1, () => tracking = v[0] == 1);
                case "TrackingRate/1": return Set(cmd, v[0] == 0 || v[0] == 1 || v[0] == 2, () => rate = (int)v[0]);
                case "SiteLatitude/1": return Set(cmd, Math.Abs(v[0]) <= 90, () => latitude = v[0]);
                case "SlewSettleTime/1": return Set(cmd, v[0] >= 0 && v[0] <= short.MaxValue && v[0] == Math.Floor(v[0]), () => settle = (int)v[0]);
                case "SlewToCoordinatesAsync/2":
                    if (!tracking) return "InvalidOperation," + cmd;
                    return Set(cmd, v[0] >= 0 && v[0] < 24 && Math.Abs(v[1]) <= 90, () =>
                    {
                        fromRa = fromRa + (ra - fromRa) * progress;
                        fromDec = fromDec + (dec - fromDec) * progress;
                        ra = v[0];
                        dec = v[1];
                        slewStart = DateTime.Now;
                    });
                case "FindHome/0": case "SiteElevation/0": case "SiteElevation/1": return "Unimplemented," + cmd;
                default: return "Unknown," + cmd;
            }
        }

        static string Ok(string cmd, double value) => "Ok," + cmd + "," + value.ToString("g", CultureInfo.InvariantCulture);

        static string Set(string cmd, bool valid, Action set)
        {
            if (!valid) return "InvalidValue," + cmd;
            set();
            return "Ok," + cmd;
        }
    }
}
