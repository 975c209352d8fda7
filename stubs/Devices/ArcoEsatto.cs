// Stand-in for the Esatto focuser box with its Arco rotator (not the hardware): answers the JSON lines of the
// ASCOM.ArcoEsatto drivers, one request a line ({"req":{"get"|"set"|"cmd":{...}}}), with a reply that mirrors
// the request under "res", the value read in place of the leaf ("done" for set and cmd). The focuser (MOT1)
// runs in steps and the rotator (MOT2) in degrees towards their targets at fixed rates. Values given as
// arguments (path=value, e.g. SWVERS.SWAPP=3.4.0, LEDBLINKSTATUS=calrestart_1, EXT_T=NC, MOT2.CAL_MODEL=arco3,
// MOT2.POSITION_DEG=200) replace the starting state. It serves the SestoSenso2AscomDriver focuser as well, whose
// requests end at their last brace with no line end, and who asks for the whole MOT1 object and stops with MOT_ABORT.
//   socat pty,raw,echo=0,link=/dev/ttyUSB6 EXEC:"mono bin/Devices.exe arcoesatto"
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Devices
{
    [Device("arcoesatto")]
    static class ArcoEsatto
    {
        const double StepsPerSecond = 5000, DegreesPerSecond = 30;

        static readonly Dictionary<string, string> state = new Dictionary<string, string>
        {
            ["MODNAME"] = "ESATTO3", ["SWVERS.SWAPP"] = "3.5.21", ["LEDBLINKSTATUS"] = "idle", ["EXT_T"] = "18.5",
            ["DIMLEDS"] = "on", ["TCOMP.STATUS"] = "0", ["MOT1.CAL_MAXPOS"] = "60000", ["MOT1.BKLASH"] = "100",
            ["MOT1.ABS_POS_STEP"] = "12000", ["ARCO"] = "0", ["ARCO_LEDBLINKSTATUS"] = "idle",
            ["MOT2.CAL_MODEL"] = "arco2", ["MOT2.REVERSE"] = "0", ["MOT2.POSITION_DEG"] = "-90",
        };

        // A move: where it started, where it goes, when it started; value gives where it is now.
        class Motor
        {
            double from, target, rate;
            DateTime started = DateTime.Now;
            public Motor(double at, double rate) { from = target = at; this.rate = rate; }
            public double Value
            {
                get
                {
                    double travel = (DateTime.Now - started).TotalSeconds * rate;
                    return Math.Abs(target - from) <= travel ? target : from + Math.Sign(target - from) * travel;
                }
            }
            public bool Moving => Value != target;
            public void GoTo(double to) { from = Value; target = to; started = DateTime.Now; }
        }

        static Motor focuser, rotator;   // the rotator's mechanical angle; its position angle adds the sync offset
        static double offset;

        static string Number(double v) => Math.Round(v, 2).ToString(CultureInfo.InvariantCulture);
        static double Parse(string v) => double.Parse(v, CultureInfo.InvariantCulture);

        public static void Run(string[] args)
        {
            foreach (string arg in args.Where(a => a.Contains("=")))
                state[arg.Substring(0, arg.IndexOf('=')).ToUpperInvariant()] = arg.Substring(arg.IndexOf('=') + 1);
            focuser = new Motor(Parse(state["MOT1.ABS_POS_STEP"]), StepsPerSecond);
            rotator = new Motor(Parse(state["MOT2.POSITION_DEG"]), DegreesPerSecond);
            var pending = new StringBuilder();
            Text.Serve('}', part =>
            {
                // A request is whole once its braces close.
                string request = pending.Append(part).ToString().Trim();
                if (request.Count(c => c == '{') > request.Count(c => c == '}')) return null;
                pending.Clear();
                return Answer(request) + "\r\n";
            });
        }

        // {"req":{"get":{"MOT1":{"STATUS":{"MST":""}}}}}: the keys in order and the value at the leaf.
        static string Answer(string request)
        {
            List<string> keys = Regex.Matches(request, "\"([^\"]*)\":").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
            Match leaf = Regex.Match(request, ":(\"(?<v>[^\"]*)\"|(?<v>[-0-9.]+))\\}+$");
            if (keys.Count < 3 || keys[0] != "req" || !leaf.Success) return "{\"res\":{\"err\":\"bad request\"}}";
            string kind = keys[1], path = string.Join(".", keys.Skip(2)).ToUpperInvariant(), value = leaf.Groups["v"].Value;
            string reply = kind == "get" ? Get(path) : kind == "set" ? Set(path, value) : kind == "cmd" ? Command(path, value) : null;
            if (reply == null) reply = "\"unknown\"";
            string body = reply;
            for (int i = keys.Count - 1; i >= 2; i--) body = "{\"" + keys[i] + "\":" + body + "}";
            return "{\"res\":{\"" + kind + "\":" + body + "}}";
        }

        static string Get(string path)
        {
            switch (path)
            {
                case "MOT1.ABS_POS_STEP": return ((int)Math.Round(focuser.Value)).ToString(CultureInfo.InvariantCulture);
                case "MOT1.STATUS.MST": return focuser.Moving ? "\"run\"" : "\"stop\"";
                case "MOT2.POSITION_DEG": return Number(rotator.Value + offset);
                case "MOT2.ABS_POS_DEG": return Number(rotator.Value);
                case "MOT2.STATUS.MST": return rotator.Moving ? "\"run\"" : "\"stop\"";
                case "MOT1": return "{\"ABS_POS\":" + Get("MOT1.ABS_POS_STEP") + ",\"CAL_MINPOS\":0,\"CAL_MAXPOS\":" + state["MOT1.CAL_MAXPOS"] +
                    ",\"STATUS\":{\"BUSY\":" + (focuser.Moving ? 1 : 0) + "}}";
                case "TCOMP": return "{\"CAL_K0\":0,\"CAL_K1\":0.5,\"CAL_K2\":0}";
            }
            if (!state.TryGetValue(path, out string v)) return null;
            return double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out _) ? v : "\"" + v + "\"";
        }

        static string Set(string path, string value)
        {
            if (!state.ContainsKey(path)) return null;
            state[path] = value;
            return "\"done\"";
        }

        static string Command(string path, string value)
        {
            switch (path)
            {
                case "MOT1.GOTO": focuser.GoTo(Math.Max(0, Math.Min(Parse(state["MOT1.CAL_MAXPOS"]), Parse(value)))); break;
                case "MOT1.MOT_STOP": case "MOT1.MOT_ABORT": focuser.GoTo(focuser.Value); break;
                case "MOT2.GOTO.DEG": case "MOT2.MOVE_ABS.DEG": rotator.GoTo(Parse(value) - offset); break;
                case "MOT2.MOVE_MEC.DEG": rotator.GoTo(Parse(value)); break;
                case "MOT2.SYNC_POS.DEG": offset = Parse(value) - rotator.Value; break;
                case "MOT2.MOT_STOP": rotator.GoTo(rotator.Value); break;
                case "DIMLEDS": state["DIMLEDS"] = value; break;
                default: return null;
            }
            return "\"done\"";
        }
    }
}
