// Stand-in for the flat panels of the ASCOM.GeminiAutoCover2 and ASCOM.ZaldeDex drivers (not the hardware): answers
// their ">X#" serial commands (each sent as a line) from a small state: a cover that opens and closes, a light and the
// brightness that it keeps. A reply is "*" + the command letter + value + "#"; L, D, B, T, Y and X get none.
// Model: std ("*HGeminiFlatPanel", firmware 402), pro ("*HGeminiFlatPanelPro", 103) or lite ("*HGeminiFlatPanelLite",
// 203, no cover); a second argument sets another firmware number, a third, "unset", a cover whose open and closed
// positions are not set yet (">A#" answers "*A0Ready#").
//   socat pty,raw,echo=0,link=/tmp/ttyGemini EXEC:"mono bin/Devices.exe geminipanel std"
using System.Threading;

namespace Devices
{
    [Device("geminipanel")]
    static class GeminiPanel
    {
        static int cover = 1, light, brightness = 128;   // cover: 1 closed, 2 open

        public static void Run(string[] args)
        {
            string model = args.Length > 0 ? args[0] : "std";
            string firmware = args.Length > 1 ? args[1] : model == "pro" ? "103" : model == "lite" ? "203" : "402";
            bool pro = model == "pro", lite = model == "lite", unset = args.Length > 2 && args[2] == "unset";
            Text.Serve('#', line =>
            {
                string command = line.Trim();
                if (command.Length < 3 || command[0] != '>') return null;
                char code = command[1];
                string arg = command.Substring(2, command.Length - 3), value;
                switch (code)
                {
                    case 'H': value = "GeminiFlatPanel" + (pro ? "Pro" : lite ? "Lite" : ""); break;
                    case 'V': value = firmware; break;
                    case 'A' when !lite: value = (unset ? "0" : "1") + "Ready"; break;
                    case 'S':
                        // lite: light; pro: motor M light L cover C; std: two fields, then motor, light, cover
                        value = lite ? light.ToString() : pro ? "0M" + light + "L" + cover + "C" : "000" + light + cover;
                        break;
                    case 'J': value = brightness.ToString(); break;
                    case 'G' when !lite: value = (cover == 2 ? 1000 : 20).ToString(); break;   // the cover's angle sensor
                    case 'O' when !lite:
                    case 'C' when !lite:
                        Thread.Sleep(1000);                          // the cover travels
                        cover = code == 'O' ? 2 : 1;
                        value = pro ? "1" : code == 'O' ? "Opened" : "Closed";
                        break;
                    case 'L': light = 1; return null;
                    case 'D': light = 0; return null;
                    case 'B': brightness = int.Parse(arg); return null;
                    default: return null;                        // T, Y, X and unknown commands
                }
                return "*" + code + value + "#";
            });
        }
    }
}
