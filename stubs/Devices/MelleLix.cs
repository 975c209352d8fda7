// Stand-in for the Hercules focuser (not the hardware): answers the 9-character frames ":<letter><6 digits>#" of the
// ASCOM.MelleLix driver and its setup dialog from a small state. A query (digits 000000; 000002 for R and F) is
// answered ":<letter><6 characters>#": S position, W moving 0/1, V firmware, T temperature in hundredths of a °C,
// L max step, F hang-up (0 hung, 1 not), R reverse 0/1, Z speed; B the backlash in two frames, ":B01fnnn#:B02fnnn#"
// (f on/off, nnn steps). Other digits set the value, with no reply: S the position, F, R, Z, B01fnnn/B02fnnn.
// G moves (no reply), Q halts (the frame comes back). The position runs towards its target at 500 steps a second
// per unit of speed, within 0..max step. Arguments: the temperature in °C (default 21.5) and the firmware text
// (6 characters, default 001.03).
//   socat pty,raw,echo=0,link=/tmp/ttyMelleLix EXEC:"mono bin/Devices.exe mellelix -2.15"
using System;
using System.Globalization;

namespace Devices
{
    [Device("mellelix")]
    static class MelleLix
    {
        const int MaxStep = 65535;
        static int from = 32000, target = 32000;     // where the last move started, and where it goes
        static DateTime started = DateTime.Now;
        static int speed = 4, reverse, hangup = 1, backinOn, backin = 50, backoutOn, backout = 20;

        static int Position()
        {
            int travel = (int)((DateTime.Now - started).TotalSeconds * 500 * speed);
            return Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel;
        }

        public static void Run(string[] args)
        {
            decimal temperature = args.Length > 0 ? decimal.Parse(args[0], CultureInfo.InvariantCulture) : 21.5m;
            string firmware = args.Length > 1 ? args[1] : "001.03";
            Text.Serve('#', command =>
            {
                if (command.Length != 9 || command[0] != ':' || !int.TryParse(command.Substring(2, 6), out int n)) return null;
                char letter = command[1];
                string value;
                switch (letter)
                {
                    case 'S' when n != 0: from = target = n; return null;
                    case 'S': value = Position().ToString("000000"); break;
                    case 'W': value = Position() != target ? "000001" : "000000"; break;
                    case 'V': value = firmware; break;
                    case 'T': value = ((int)(temperature * 100)).ToString("000000;-00000"); break;
                    case 'L': value = MaxStep.ToString("000000"); break;
                    case 'F' when n == 2: value = hangup.ToString("000000"); break;
                    case 'F': hangup = n; return null;
                    case 'R' when n == 2: value = reverse.ToString("000000"); break;
                    case 'R': reverse = n; return null;
                    case 'Z' when n == 0: value = speed.ToString("000000"); break;
                    case 'Z': from = Position(); started = DateTime.Now; speed = n; return null;
                    case 'B' when n == 0:
                        return ":B01" + backinOn + backin.ToString("000") + "#:B02" + backoutOn + backout.ToString("000") + "#";
                    case 'B' when n / 10000 == 1: backinOn = n / 1000 % 10; backin = n % 1000; return null;
                    case 'B' when n / 10000 == 2: backoutOn = n / 1000 % 10; backout = n % 1000; return null;
                    case 'G':
                        from = Position();
                        target = Math.Min(n, MaxStep);
                        started = DateTime.Now;
                        return null;
                    case 'Q': from = target = Position(); return command;
                    default: return null;
                }
                return ":" + letter + value + "#";
            });
        }
    }
}
