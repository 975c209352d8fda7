// Stand-in for the lens controller of the FenmeZo focuser (not the hardware): a lens on its mount that answers the
// driver's text lines from a small state. "P": the focus position; "R": the lens's f-number range "widest-narrowest";
// "A<f-number>": sets the aperture, refused outside the range; "C": calibrates, the focus runs to its near stop and
// back to infinity, which becomes position 0. A refusal is "ERR <reason>".
// Args: the widest and narrowest f-number (default 1.8 22), the focus position at start (default 2500).
//   socat pty,raw,echo=0,link=/dev/ttyUSB30 EXEC:"mono bin/Devices.exe fenmezo 2.8 32 1200"
using System.Globalization;

namespace Devices
{
    [Device("fenmezo")]
    static class FenmeZo
    {
        static string F(double value) => value.ToString(CultureInfo.InvariantCulture);

        public static void Run(string[] args)
        {
            double widest = args.Length > 1 ? double.Parse(args[0], CultureInfo.InvariantCulture) : 1.8;
            double narrowest = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 22;
            int position = args.Length > 2 ? int.Parse(args[2], CultureInfo.InvariantCulture) : 2500;
            double aperture = widest;
            Text.Serve('\n', line =>
            {
                string command = line.Trim(), arg = command.Length > 1 ? command.Substring(1) : "";
                switch (command.Length > 0 ? command[0] : ' ')
                {
                    case 'P': return position + "\n";
                    case 'R': return F(widest) + "-" + F(narrowest) + "\n";
                    case 'A':
                        if (!double.TryParse(arg, NumberStyles.Float, CultureInfo.InvariantCulture, out double f) || f < widest || f > narrowest)
                            return "ERR f/" + arg + " is outside the lens's f/" + F(widest) + "-" + F(narrowest) + "\n";
                        aperture = f;
                        return "OK aperture f/" + F(aperture) + "\n";
                    case 'C': position = 0; return "OK\n";
                    default: return "ERR unknown command " + command + "\n";
                }
            });
        }
    }
}
