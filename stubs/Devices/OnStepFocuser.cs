// Stand-in for the focusers of an OnStep telescope controller (not the hardware): answers the LX200-style
// ":F..#" commands of the ASCOM.OnStep focuser driver and its setup dialog, and ":GVN#" (firmware version), from a
// small state per focuser: position running towards its target at a fixed rate, limits, microns a step, backlash,
// deadband, temperature compensation (switch, coefficient, reference temperature), DC motor power; the temperature
// starts at its given value and drifts by so many °C a minute. A reply is "<value>#", or one character 0/1 (M/S for
// moving/stopped); moves, homing and halt get none. Firmware 4.16 and older takes no choice of focuser (":FA<n>#"
// answers 0); only firmware above 10.00 tells the active focuser's number on ":FA#". A frame of the error correction
// protocol starts with ';' in place of ':' and carries two hex digits (byte sum mod 256 of what comes before them)
// ahead of its '#'; its reply carries the same after the value, then '#'; a frame whose digits don't fit gets none.
// Arguments, name=value: tcp=<port> (listen on 127.0.0.1:<port>; else serial over standard input and output),
// version=<firmware, default 10.22c>, focusers=<0..6, default 2>, dc=<focuser with a DC motor, default none>,
// temperature=<°C, default 12.5>, drift=<°C a minute, default 0>.
//   socat pty,raw,echo=0,link=/dev/ttyACM30 EXEC:"mono bin/Devices.exe onstepfocuser version=4.16g focusers=1"
//   mono bin/Devices.exe onstepfocuser tcp=9998 temperature=8 drift=-3
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("onstepfocuser")]
    static class OnStepFocuser
    {
        const double StepsPerSecond = 2000;
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly object sync = new object();

        class Unit
        {
            public int Max, From, Target, Backlash, Deadband = 5, Power = 50;
            public double Microns, Coefficient, Reference;
            public bool Tcf;
            public DateTime Started = DateTime.Now;

            public int Position()
            {
                int travel = (int)((DateTime.Now - Started).TotalSeconds * StepsPerSecond);
                return Math.Abs(Target - From) <= travel ? Target : From + Math.Sign(Target - From) * travel;
            }

            public void MoveTo(int target) { From = Position(); Target = target; Started = DateTime.Now; }
            public void SetAt(int position) { From = Target = position; }
        }

        static string version = "10.22c";
        static int number, active = 1, dc;     // number: the version as major * 100 + minor
        static double temperature0 = 12.5, drift;
        static readonly DateTime start = DateTime.Now;
        static List<Unit> units;

        static double Temperature => Math.Round(temperature0 + drift * (DateTime.Now - start).TotalMinutes, 2);

        static string Checksum(string text) => (text.Sum(c => (int)c) % 256).ToString("X2");

        // The reply to a command (null: none).
        static string Answer(string command)
        {
            if (command.StartsWith(";"))
            {
                string body = command.Substring(0, command.Length - 1);
                if (body.Length < 3 || Checksum(body.Substring(0, body.Length - 2)) != body.Substring(body.Length - 2)) return null;
                string reply = Answer(":" + body.Substring(1, body.Length - 3) + "#");
                if (reply == null) return null;
                string value = reply.TrimEnd('#');
                return value + Checksum(value) + "#";
            }
            string c = command.Trim(':', '#');
            if (c == "GVN") return version + "#";
            if (c == "fA") return units.Count >= 2 ? "1" : "0";
            if (c.Length == 3 && c[0] == 'F' && c[2] == 'a' && char.IsDigit(c[1])) return c[1] - '0' <= units.Count ? "1" : "0";
            if (c == "FA") return units.Count == 0 ? "0" : number > 1000 ? active.ToString() : "1";
            if (c.Length == 3 && c.StartsWith("FA"))
            {
                int n = c[2] - '0';
                if (number <= 416 || n < 1 || n > units.Count) return "0";
                active = n;
                return "1";
            }
            if (units.Count == 0 || c.Length < 2 || c[0] != 'F') return "0";
            Unit u = units[active - 1];
            string arg = c.Substring(2);
            switch (c.Substring(0, 2))
            {
                case "Fa": return active == 1 ? "1" : "0";
                case "Fp": return dc == active ? "1" : "0";
                case "FP": return u.Power + "#";
                case "Fi": return "0#";
                case "Fm": return u.Max + "#";
                case "Fu": return u.Microns.ToString(Inv) + "#";
                case "Fg": return u.Position() + "#";
                case "Ft": return Temperature.ToString(Inv) + "#";
                case "Fe": return (Temperature - u.Reference).ToString("0.0#", Inv) + "#";
                case "FT": return u.Position() != u.Target ? "M" : "S";
                case "Fh": u.MoveTo(u.Max / 2); return null;
                case "FZ": u.SetAt(0); return null;
                case "FH": u.SetAt(u.Max / 2); return null;
                case "FQ": u.SetAt(u.Position()); return null;
                case "FS":
                    if (!int.TryParse(arg, NumberStyles.Integer, Inv, out int target) || target < 0 || target > u.Max) return "0";
                    u.MoveTo(target);
                    return "1";
                case "Fb":
                case "Fd":
                    if (arg == "") return (c[1] == 'b' ? u.Backlash : u.Deadband) + "#";
                    if (!int.TryParse(arg, NumberStyles.Integer, Inv, out int steps) || steps < (c[1] == 'b' ? 0 : 1) || steps > 32767) return "0";
                    if (c[1] == 'b') u.Backlash = steps; else u.Deadband = steps;
                    return "1";
                case "Fc":
                    if (arg == "") return u.Tcf ? "1" : "0";
                    if (arg != "0" && arg != "1") return "0";
                    if (arg == "1" && !u.Tcf) u.Reference = Temperature;
                    u.Tcf = arg == "1";
                    return "1";
                case "FC":
                    if (arg == "") return u.Coefficient.ToString("0.0##", Inv) + "#";
                    if (!double.TryParse(arg, NumberStyles.Float, Inv, out double coefficient) || Math.Abs(coefficient) > 999) return "0";
                    u.Coefficient = coefficient;
                    return "1";
            }
            return "0";
        }

        static string Locked(string command)
        {
            lock (sync) return Answer(command);
        }

        public static void Run(string[] args)
        {
            var a = args.Select(s => s.Split(new[] { '=' }, 2)).Where(p => p.Length == 2).ToDictionary(p => p[0], p => p[1]);
            if (a.ContainsKey("version")) version = a["version"];
            string[] v = version.Split('.');
            number = int.Parse(v[0], Inv) * 100 + int.Parse(new string(v[1].TakeWhile(char.IsDigit).ToArray()), Inv);
            int count = a.ContainsKey("focusers") ? int.Parse(a["focusers"], Inv) : 2;
            if (a.ContainsKey("dc")) dc = int.Parse(a["dc"], Inv);
            if (a.ContainsKey("temperature")) temperature0 = double.Parse(a["temperature"], Inv);
            if (a.ContainsKey("drift")) drift = double.Parse(a["drift"], Inv);
            // Focuser n: 50000 / n steps of travel, 0.5 * n µm a step, at a third of its travel.
            units = Enumerable.Range(1, count).Select(n => new Unit { Max = 50000 / n, Microns = 0.5 * n, Reference = temperature0 }).ToList();
            foreach (Unit u in units) u.SetAt(u.Max / 3);
            if (!a.ContainsKey("tcp"))
            {
                Text.Serve('#', Locked);
                return;
            }
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(a["tcp"], Inv));
            listener.Start();
            Console.Error.WriteLine("onstepfocuser on 127.0.0.1:" + a["tcp"] + ", firmware " + version + ", " + count + " focuser(s)");
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() =>
                {
                    using (client)
                    using (NetworkStream stream = client.GetStream())
                        try
                        {
                            var command = new StringBuilder();
                            int b;
                            while ((b = stream.ReadByte()) >= 0)
                            {
                                command.Append((char)b);
                                if (b != '#') continue;
                                string reply = Locked(command.ToString());
                                Console.Error.WriteLine("<- " + command + (reply == null ? "" : "  -> " + reply));
                                command.Clear();
                                if (reply == null) continue;
                                byte[] bytes = Encoding.ASCII.GetBytes(reply);
                                stream.Write(bytes, 0, bytes.Length);
                            }
                        }
                        catch (IOException) { }
                }) { IsBackground = true }.Start();
            }
        }
    }
}
