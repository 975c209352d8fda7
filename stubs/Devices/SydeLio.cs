// Stand-in for the SydeLio dome controller, a rotating dome with a battery-driven shutter (not the hardware): answers
// the "\r"-ended text commands of the ASCOM.SydeLio dome driver, one "\r"-ended line each, from a small state.
// "> n" is echoed as "n"; "VER" gives the firmware version; "V 1" the status line
//   az state sidereal target direction shutterState shutterPercent*10 mV mA encoder m°C charge relay errorBits
// and "V" the old short one "az state shutterState"; "HOME ?" and "PARK ?" give 1 or 0; "GO <az>", "GO H", "GO P",
// "ANGLE <az>" (sync), "PARK <az>" (set the park azimuth), "STOP", "OPEN" and "CLOSE" give "OK"; anything else "ERR".
// The dome turns at 10 degrees a second the shorter way round (state 1, 9 while finding home; direction 1 clockwise,
// 2 anticlockwise); home is at 0, park at 180 until set. The shutter takes 4 s to open or close (states 0 open,
// 1 closed, 2 opening, 3 closing, 6 not fitted); below 11500 mV its battery sets error bit 1 (low battery).
// Arguments: firmware version (default 1.52) and the shutter battery in mV, or "none" for no shutter (default 12600).
//   socat pty,raw,echo=0,link=/tmp/ttySydeLio EXEC:"mono bin/Devices.exe sydelio 1.52 12600"
using System;
using System.Globalization;

namespace Devices
{
    [Device("sydelio")]
    static class SydeLio
    {
        const double DegreesPerSecond = 10, ShutterSeconds = 4, Home = 0;
        const int LowBatteryMilliVolts = 11500;
        static double from = 90, target = 90, park = 180;
        static int moving = 1;                   // the state code while turning: 1, or 9 when finding home
        static DateTime started = DateTime.Now;
        static double shutterFrom, shutterTarget; // percent open
        static DateTime shutterStarted = DateTime.Now;

        static double Turn() => ((target - from) % 360 + 540) % 360 - 180;   // the shorter way, -180..180

        static double Norm(double az) => (Math.Round(az, 2) % 360 + 360) % 360;

        static double Angle()
        {
            double turn = Turn(), travel = (DateTime.Now - started).TotalSeconds * DegreesPerSecond;
            return Math.Abs(turn) <= travel ? target : Norm(from + Math.Sign(turn) * travel);
        }

        static double Percent()
        {
            double travel = (DateTime.Now - shutterStarted).TotalSeconds * 100 / ShutterSeconds;
            return Math.Abs(shutterTarget - shutterFrom) <= travel ? shutterTarget : shutterFrom + Math.Sign(shutterTarget - shutterFrom) * travel;
        }

        static void GoTo(double az, int state)
        {
            from = Angle();
            target = Norm(az);
            moving = state;
            started = DateTime.Now;
        }

        static void Shutter(double percent)
        {
            shutterFrom = Percent();
            shutterTarget = percent;
            shutterStarted = DateTime.Now;
        }

        static string F(double value) => value.ToString("0.##", CultureInfo.InvariantCulture);

        public static void Run(string[] args)
        {
            string version = args.Length > 0 ? args[0] : "1.52";
            bool fitted = !(args.Length > 1 && args[1] == "none");
            int milliVolts = fitted && args.Length > 1 ? int.Parse(args[1], CultureInfo.InvariantCulture) : fitted ? 12600 : 0;
            Text.Serve('\r', line =>
            {
                string[] words = line.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                string command = words.Length > 0 ? words[0] : "", arg = words.Length > 1 ? words[1] : null;
                double value;
                bool number = double.TryParse(arg, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
                double az = Angle(), percent = Percent();
                bool turning = az != target, shutterMoving = percent != shutterTarget;
                string reply = "OK";
                switch (command)
                {
                    case ">": reply = arg; break;
                    case "VER": reply = version; break;
                    case "V":
                        int state = turning ? moving : 0;
                        int shutter = !fitted ? 6 : shutterMoving ? (shutterTarget > percent ? 2 : 3) : percent > 0 ? 0 : 1;
                        reply = arg == "1"
                            ? string.Join(" ", F(az), state, 0, F(target), !turning ? 0 : Turn() > 0 ? 1 : 2, shutter,
                                fitted ? (int)(percent * 10) : -1, milliVolts, shutterMoving ? 1200 : 0, (int)(az * 10), 21000,
                                fitted ? milliVolts * 3 : 0, turning ? 1 : 0, fitted && milliVolts < LowBatteryMilliVolts ? 1 : 0)
                            : string.Join(" ", F(az), state, shutter);
                        break;
                    case "HOME" when arg == "?": reply = !turning && az == Home ? "1" : "0"; break;
                    case "PARK" when arg == "?": reply = !turning && az == park ? "1" : "0"; break;
                    case "PARK" when number: park = Norm(value); break;
                    case "GO" when arg == "H": GoTo(Home, 9); break;
                    case "GO" when arg == "P": GoTo(park, 1); break;
                    case "GO" when number: GoTo(value, 1); break;
                    case "ANGLE" when number: from = target = Norm(value); break;
                    case "STOP": from = target = az; shutterFrom = shutterTarget = percent; break;
                    case "OPEN" when fitted: Shutter(100); break;
                    case "CLOSE" when fitted: Shutter(0); break;
                    default: reply = "ERR"; break;
                }
                return reply + "\r";
            });
        }
    }
}
