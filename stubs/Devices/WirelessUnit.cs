// Stand-in for the Wi-Fi "Wireless Unit" mount controller behind the GarriRia telescope drivers (050, 106): not the
// hardware, a UDP and TCP service on <address>:60023 that answers each "$HEADR?..." or "$HEADR=..." datagram (or
// line on a TCP connection) with one "$HEADR=...\r\n" datagram (or line) from a small state: the unit's clock and
// site, a German mount that points (RA/Dec) and tracks, slews to a target over 2 s, moves its axes at given rates
// (for the time a $MTMV1/$MTMV2 command gives), syncs, and keeps the settings it is sent
// (goto speed, guide speeds, backlash, LEDs, Wi-Fi station mode). A goto below the horizon gets BELOWHORIZON, a
// firmware block with a wrong checksum or an unknown command NG. Firmware blocks ($SYUPD=address,data,checksum) are
// kept, and ending the update ($SYUPD=00000000) takes the version text found at FFE00010 in them.
// The unit's address is a loopback address of its own (not 127.0.0.1), because the 106 driver listens on port
// 60023 of every address for the replies.
//   mono bin/Devices.exe wirelessunit <address> [firmware version=2.20] [mount model=7]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("wirelessunit")]
    static class WirelessUnit
    {
        const double GotoSeconds = 2, SiderealDegPerSec = 15.041 / 3600;
        static readonly CultureInfo C = CultureInfo.InvariantCulture;
        static string address, stationSsid = "", stationPassword = "";
        static double version, lon = 139.5, lat = 35.25, tz = 9, ra, dec, rateX, rateY, moveX, moveY;
        static double guideRa = 0.5, guideDec = 0.5, mountVersion = 1.5, targetA = double.NaN, targetB;
        static int model, status, targetType = 1, gotoSpeed = 700, power = 3, mountType, ledLevel = 5, polarLed = 5,
            stopPoint, flipPoint, backlashRa, backlashDec, aligned, stationAuto, stationConnected;
        static TimeSpan clockOffset;                        // unit clock minus this machine's clock
        static DateTime last = DateTime.UtcNow, moveUntil, gotoEnd;
        static double gotoRa, gotoDec, fromRa, fromDec;
        static readonly Dictionary<uint, byte> flash = new Dictionary<uint, byte>();
        static string lastBlock = "00000000";
        static readonly string[] accessPoints = { "Observatory", "Home" };

        public static void Run(string[] args)
        {
            address = args.Length > 0 ? args[0] : "127.0.0.2";
            version = args.Length > 1 ? double.Parse(args[1], C) : 2.20;
            model = args.Length > 2 ? int.Parse(args[2]) : 7;
            Home();
            var tcp = new TcpListener(IPAddress.Parse(address), 60023);
            tcp.Start();
            new Thread(() => { while (true) { var client = tcp.AcceptTcpClient(); new Thread(() => Serve(client)) { IsBackground = true }.Start(); } }) { IsBackground = true }.Start();
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Parse(address), 60023)))
            {
                Console.Error.WriteLine("wireless unit on " + address + ":60023 (UDP, TCP), firmware " + version.ToString("0.00", C));
                while (true)
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    byte[] bytes = Encoding.ASCII.GetBytes(Reply(Encoding.ASCII.GetString(udp.Receive(ref from)).Trim()) + "\r\n");
                    udp.Send(bytes, bytes.Length, from);
                }
            }
        }

        // One TCP connection: a reply line for each command line, until the driver closes it.
        static void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            using (var reader = new System.IO.StreamReader(stream, Encoding.ASCII))
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    if (line.Trim().Length == 0) continue;
                    byte[] bytes = Encoding.ASCII.GetBytes(Reply(line.Trim()) + "\r\n");
                    stream.Write(bytes, 0, bytes.Length);
                }
            }
        }

        static readonly object gate = new object();

        static string Reply(string command)
        {
            string reply;
            lock (gate)
            {
                try { reply = Answer(command); }
                catch (Exception) { reply = Head(command) + "=NG"; }
            }
            Console.Error.WriteLine("<- " + command + "  -> " + reply);
            return reply;
        }

        static string Head(string command) => command.Length >= 6 ? command.Substring(0, 6) : command;

        static string Answer(string command)
        {
            Update();
            string head = Head(command);
            bool query = command.Length > 6 && command[6] == '?';
            string[] f = command.Length > 7 ? command.Substring(7).Split(',') : new string[0];
            string R(params object[] values) => head + "=" + string.Join(",", values.Select(v => Convert.ToString(v, C)));
            switch (head)
            {
                case "$SYVER": return R(version.ToString("0.00", C));
                case "$MTVER": return R(mountVersion.ToString("0.00", C));
                case "$MTMDL": return R(model, 1000, 1000);
                case "$SYLOC":
                    if (!query) { lon = D(f[0]); lat = D(f[1]); tz = D(f[2]); }
                    return R(lon, lat, tz);
                case "$SYUTM":
                    if (!query) clockOffset = Time(f) - DateTime.UtcNow;
                    return Fields(head, Now, true);
                case "$SYLTM":
                    if (!query) clockOffset = Time(f).AddHours(-tz) - DateTime.UtcNow;
                    return Fields(head, Now.AddHours(tz), false);
                case "$MTSTA":
                    double ha = HourAngle(ra), az, alt;
                    AltAz(ha, dec, lat, out az, out alt);
                    bool normal = ha >= 0;                      // west of the meridian: the tube on the west side
                    return R((Julian(Now) - 2400000.5).ToString("f6", C), status, 0, 0, (ha * 15 + (normal ? 0 : 180)).ToString("f4", C),
                        (normal ? dec : 180 - dec).ToString("f4", C), az.ToString("f4", C), alt.ToString("f4", C), ra.ToString("f6", C),
                        dec.ToString("f6", C), targetType, 0);
                case "$MTTGT": return Goto(int.Parse(f[0]), D(f[1]), D(f[2])) ? R("OK") : R("BELOWHORIZON");
                case "$ALIGN":
                    int kind = int.Parse(f[0]);
                    if (kind == 0 && double.IsNaN(targetA)) return R("NG");
                    if (kind == 0) { ra = targetA; dec = targetB; }
                    else Position(kind, D(f[1]), D(f[2]), out ra, out dec);
                    aligned++;
                    return R("OK");
                case "$ALLST": return R(aligned);
                case "$MTCPI":
                    double r, d;
                    Position(int.Parse(f[0]), D(f[1]), D(f[2]), out r, out d);
                    return R(HourAngle(r) >= 0 ? 0 : 1);
                case "$MTSTP": status = 0; rateX = rateY = 0; moveUntil = Now; return R("OK");
                case "$MTMV1":
                case "$MTMV2":
                    moveUntil = Now.AddSeconds(D(f[0])); moveX = D(f[1]); moveY = D(f[2]);
                    return R("OK");
                case "$MTRAT":
                    if (!query) { rateX = D(f[0]); rateY = D(f[1]); }
                    return R(rateX, rateY);
                case "$MTINI": Home(); return R("OK");
                case "$MTAGS": if (!query) { guideRa = D(f[0]); guideDec = D(f[1]); } return R(guideRa, guideDec);
                case "$MTGTS": if (!query) gotoSpeed = int.Parse(f[0]); return R(gotoSpeed);
                case "$MTBLC": if (!query) { backlashRa = int.Parse(f[0]); backlashDec = int.Parse(f[1]); } return R(backlashRa, backlashDec);
                case "$MTPWR": if (!query) power = int.Parse(f[0]); return R(power);
                case "$MTTYP": if (!query) mountType = int.Parse(f[0]); return R(mountType);
                case "$MTCOM": if (!query) { stopPoint = int.Parse(f[0]); flipPoint = int.Parse(f[1]); } return R(stopPoint, flipPoint);
                case "$SYLED": if (!query) ledLevel = int.Parse(f[0]); return R(ledLevel, 0);
                case "$MTPSL": polarLed = int.Parse(f[0]); return R(polarLed);
                case "$WFSID": return R("WirelessUnit");
                case "$WFPWD": return R("12345678");
                case "$WFCHN": return R(6);
                case "$WFSTS":
                    if (!query) { stationAuto = int.Parse(f[0]); stationSsid = f[2]; stationPassword = f[3]; }
                    return R(stationAuto, 1, stationSsid, stationPassword);
                case "$WFSTC":
                    if (!query && f[0] == "1" && !accessPoints.Contains(stationSsid)) return R("NG");
                    if (!query) stationConnected = int.Parse(f[0]);
                    return R(stationConnected, "\"" + (stationConnected == 1 ? address : "") + "\"");
                case "$WFAPL": return R(accessPoints.Length, string.Join(",", accessPoints.Select((s, i) => (-45 - 20 * i) + ",\"" + s + "\"," + (6 + 5 * i))));
                case "$SYUPD": return query ? R(lastBlock) : Flash(f);
                default: return R("NG");
            }
        }

        static double D(string s) => double.Parse(s, C);
        static DateTime Now => DateTime.UtcNow + clockOffset;
        static DateTime Time(string[] f) => new DateTime(int.Parse(f[0]), int.Parse(f[1]), int.Parse(f[2]), int.Parse(f[3]), int.Parse(f[4]), 0, DateTimeKind.Utc).AddSeconds(D(f[5]));
        static string Fields(string head, DateTime t, bool fraction) =>
            head + "=" + string.Join(",", t.Year, t.Month, t.Day, t.Hour, t.Minute) + "," + (fraction ? (t.Second + t.Millisecond / 1000.0).ToString("0.000", C) : t.Second.ToString(C));

        // Moves the state on to now: a goto runs, a stopped mount drifts with the sky, axis moves and rates act.
        static void Update()
        {
            DateTime now = Now;
            double seconds = (now - last).TotalSeconds, perSecond = 1.00273790935 / 3600;
            // the part of this interval that a timed axis move ($MTMV1/$MTMV2) still covered
            double moving = Math.Max(0, Math.Min(seconds, (moveUntil - last).TotalSeconds));
            last = now;
            if (status == 2)
            {
                double done = Math.Min(1, 1 - (gotoEnd - now).TotalSeconds / GotoSeconds);
                ra = Norm24(fromRa + Delta(fromRa, gotoRa) * done);
                dec = fromDec + (gotoDec - fromDec) * done;
                if (done >= 1) status = targetType == 3 ? 1 : 0;
                return;
            }
            double x = rateX * seconds + moveX * moving, y = rateY * seconds + moveY * moving;   // sidereal multiples x seconds
            if (status != 1) ra = Norm24(ra + (seconds - x) * perSecond);
            else ra = Norm24(ra - x * perSecond);
            dec = Math.Max(-90, Math.Min(90, dec + y * SiderealDegPerSec));
        }

        static void Home()
        {
            status = 0; targetType = 1; rateX = rateY = 0;
            dec = lat >= 0 ? 90 : -90;
            ra = Lst();
        }

        // Sends the mount to a target: 1 home, 2 azimuth/altitude, 3 RA/Dec. False when it is below the horizon.
        static bool Goto(int type, double a, double b)
        {
            double r, d, az, alt;
            if (type == 1) { r = Lst(); d = lat >= 0 ? 90 : -90; }
            else Position(type, a, b, out r, out d);
            AltAz(HourAngle(r), d, lat, out az, out alt);
            if (type != 1 && alt < 0) return false;
            if (type == 3) { targetA = a; targetB = b; }
            fromRa = ra; fromDec = dec; gotoRa = r; gotoDec = d;
            targetType = type;
            status = 2;
            gotoEnd = Now.AddSeconds(GotoSeconds);
            return true;
        }

        // RA/Dec of a target given as RA/Dec (3) or azimuth/altitude (2).
        static void Position(int type, double a, double b, out double r, out double d)
        {
            if (type != 2) { r = Norm24(a); d = b; return; }
            double A = Rad(a), h = Rad(b), phi = Rad(lat);
            d = Deg(Math.Asin(Math.Sin(phi) * Math.Sin(h) + Math.Cos(phi) * Math.Cos(h) * Math.Cos(A)));
            double ha = Deg(Math.Atan2(-Math.Sin(A) * Math.Cos(h), Math.Sin(h) * Math.Cos(phi) - Math.Cos(h) * Math.Sin(phi) * Math.Cos(A))) / 15;
            r = Norm24(Lst() - ha);
        }

        // Azimuth (from north through east) and altitude of an hour angle and declination, seen from a latitude.
        internal static void AltAz(double ha, double d, double lat, out double az, out double alt)
        {
            double H = Rad(ha * 15), dd = Rad(d), phi = Rad(lat);
            alt = Deg(Math.Asin(Math.Sin(phi) * Math.Sin(dd) + Math.Cos(phi) * Math.Cos(dd) * Math.Cos(H)));
            az = (Deg(Math.Atan2(-Math.Cos(dd) * Math.Sin(H), Math.Sin(dd) * Math.Cos(phi) - Math.Cos(dd) * Math.Sin(phi) * Math.Cos(H))) + 360) % 360;
        }

        // A firmware block: its address, 128 data bytes (hex) and a checksum (the sum of address and data bytes).
        static string Flash(string[] f)
        {
            if (f[0] == "00000000")
            {
                var text = new StringBuilder();
                for (uint a = 0xFFE00010; flash.TryGetValue(a, out byte b) && b != 0 && b != 0xFF; a++) text.Append((char)b);
                double v;
                if (double.TryParse(text.ToString().TrimStart('='), NumberStyles.Float, C, out v)) version = v;
                return "$SYUPD=00000000";
            }
            uint address = uint.Parse(f[0], NumberStyles.HexNumber);
            byte[] data = Enumerable.Range(0, f[1].Length / 2).Select(i => byte.Parse(f[1].Substring(2 * i, 2), NumberStyles.HexNumber)).ToArray();
            int sum = BitConverter.GetBytes(address).Sum(b => b) + data.Sum(b => b);
            if ((sum & 0xFF) != int.Parse(f[2], NumberStyles.HexNumber)) return "$SYUPD=NG";
            for (uint i = 0; i < data.Length; i++) flash[address + i] = data[i];
            return "$SYUPD=" + (lastBlock = f[0]);
        }

        internal static double Julian(DateTime t) => t.ToOADate() + 2415018.5;
        // Local sidereal time in hours of a UTC time and an east longitude.
        internal static double Lst(DateTime utc, double lon) => Norm24(18.697374558 + 24.06570982441908 * (Julian(utc) - 2451545.0) + lon / 15);
        static double Lst() => Lst(Now, lon);
        static double HourAngle(double r) { double h = Norm24(Lst() - r); return h > 12 ? h - 24 : h; }
        static double Delta(double from, double to) { double d = Norm24(to - from); return d > 12 ? d - 24 : d; }
        internal static double Norm24(double h) => (h % 24 + 24) % 24;
        internal static double Rad(double deg) => deg * Math.PI / 180;
        internal static double Deg(double rad) => rad * 180 / Math.PI;
    }
}
