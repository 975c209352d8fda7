// Stand-in for the Beaver dome controller, a rotation unit with its shutter (not the hardware): answers the
// "!dome <cmd> [value]#", "!shutter <cmd> [value]#" and "!seletek <cmd>#" commands of the ASCOM.Beaver dome driver
// and of its firmware updater from a small state, over serial (standard input/output, for socat) or over UDP on
// 127.0.0.1:<port>. Each command gets "!<command>:<value>#" (value empty when there is none), a command it does not
// know "!<command>:ERR#". The dome turns at 10 degrees a second the shorter way round (status bit 0 clockwise,
// bit 1 anticlockwise); the shutter takes 3 s to open or close; "!shutter ...#" reaches the same shutter.
// Firmware update: "!seletek usbnetotaupdate <n>#" is answered, then the device asks for the image in chunks,
// "!From <offset> size <count>#", and reads count bytes and their CRC16 (poly 0x1021, seed 0xFFFF, low byte first);
// a chunk whose CRC fails is asked for again, the third failure ends with "!seletek ignore#", the whole image with
// "!seletek echo#". Nothing is flashed: the image is kept in memory and its size and CRC logged.
// Board (first argument): beaver3mp (default), beaver2.2m, caterpillarssr, starling.
//   socat pty,raw,echo=0,link=/tmp/ttyBeaver EXEC:"mono bin/Devices.exe beaver beaver3mp"
//   mono bin/Devices.exe beaver beaver2.2m udp 10010
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Devices
{
    [Device("beaver")]
    static class Beaver
    {
        const double DegreesPerSecond = 10, ShutterSeconds = 3;
        const int ChunkSize = 256, MaxTries = 3;
        static string version;
        static double from = 90, target = 90, home = 0, park = 180;
        static DateTime started = DateTime.Now, shutterDone = DateTime.MinValue;
        static int shutter = 1;                  // where the shutter is going: 0 open, 1 closed
        static byte[] image;                     // the firmware being received, null when no update runs
        static int offset, size, tries;

        public static void Run(string[] args)
        {
            string board = args.Length > 0 ? args[0] : "beaver3mp";
            switch (board)
            {
                case "beaver3mp": version = "0:1.1.3 Beaver3mp LOCo3mp 1.0 None Mode=Rot"; break;
                case "beaver2.2m": version = "7:1.1.3 Beaver 2.2M rotator"; break;
                case "caterpillarssr": version = "0:1.0.4 CaterpillarSSR LOCo3mp 1.0"; break;
                case "starling": version = "0:2.0.1 Starling LOCo3mp 1.0"; break;
                default: throw new ArgumentException("board: beaver3mp, beaver2.2m, caterpillarssr or starling");
            }
            if (args.Length > 2 && args[1] == "udp") ServeUdp(int.Parse(args[2]));
            else ServeSerial();
        }

        static void ServeSerial()
        {
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            Action<string> send = s =>
            {
                byte[] bytes = Encoding.ASCII.GetBytes(s);
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            };
            var command = new StringBuilder();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                command.Append((char)b);
                if (b != '#') continue;
                send(Answer(command.ToString()));
                command.Clear();
                if (image == null) continue;
                // An update: each request is followed by its chunk and CRC, read as raw bytes.
                for (string request = Ota(null); ; request = Ota(Read(input, size + 2)))
                {
                    send(request);
                    if (image == null) break;
                }
            }
        }

        static byte[] Read(Stream input, int count)
        {
            var data = new byte[count];
            for (int n = 0, got; n < count; n += got)
                if ((got = input.Read(data, n, count - n)) <= 0) throw new EndOfStreamException();
            return data;
        }

        static void ServeUdp(int port)
        {
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, port)))
                while (true)
                {
                    var peer = new IPEndPoint(IPAddress.Any, 0);
                    byte[] data = udp.Receive(ref peer);
                    bool updating = image != null;
                    string reply = updating ? Ota(data) : Answer(Encoding.ASCII.GetString(data));
                    Send(udp, peer, reply);
                    if (!updating && image != null) Send(udp, peer, Ota(null));
                }
        }

        static void Send(UdpClient udp, IPEndPoint peer, string message)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(message);
            udp.Send(bytes, bytes.Length, peer);
        }

        static double Azimuth(out int direction)
        {
            double way = ((target - from) % 360 + 540) % 360 - 180;        // the shorter way, -180..180
            double travel = (DateTime.Now - started).TotalSeconds * DegreesPerSecond;
            direction = Math.Abs(way) <= travel ? 0 : Math.Sign(way);
            double at = direction == 0 ? target : from + direction * travel;
            return (at % 360 + 360) % 360;
        }

        static double Azimuth() => Azimuth(out _);

        static void Goto(double azimuth)
        {
            from = Azimuth();
            target = azimuth;
            started = DateTime.Now;
        }

        static bool Near(double azimuth)
        {
            double at = Azimuth(out int direction);
            return direction == 0 && Math.Abs(((at - azimuth) % 360 + 540) % 360 - 180) < 0.5;
        }

        static int ShutterStatus() => DateTime.Now < shutterDone ? 2 + shutter : shutter;

        static void MoveShutter(int to)
        {
            shutter = to;
            shutterDone = DateTime.Now.AddSeconds(ShutterSeconds);
        }

        static string Answer(string message)
        {
            string command = message.Trim().TrimStart('!').TrimEnd('#');
            string[] words = command.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string group = words.Length > 0 ? words[0] : "", cmd = words.Length > 1 ? words[1] : "";
            double value = 0;
            bool hasValue = words.Length > 2 && double.TryParse(words[2], NumberStyles.Float, CultureInfo.InvariantCulture, out value);
            object reply = "";
            switch (group + " " + cmd)
            {
                case "seletek tversion": reply = version; break;
                case "seletek usbnetotaupdate" when hasValue && value >= 0:
                    image = new byte[(int)value];
                    offset = tries = 0;
                    break;
                case "dome gotoaz" when hasValue && value >= 0 && value <= 360: Goto(value); break;
                case "dome setaz" when hasValue && value >= 0 && value <= 360: from = target = value; break;
                case "dome getaz": reply = Azimuth().ToString("0.0", CultureInfo.InvariantCulture); break;
                case "dome status": Azimuth(out int direction); reply = direction > 0 ? 1 : direction < 0 ? 2 : 0; break;
                case "dome abort": from = target = Azimuth(); break;
                case "dome gohome": case "domerot calibrate": Goto(home); break;
                case "dome gopark": Goto(park); break;
                case "dome setpark": park = Azimuth(); break;
                case "dome athome": reply = Near(home) ? 1 : 0; break;
                case "dome atpark": reply = Near(park) ? 1 : 0; break;
                case "dome init": case "dome autocalrot": case "dome autocalshutter": case "dome setshutterip": break;
                case "dome openshutter": case "shutter openshutter": MoveShutter(0); break;
                case "dome closeshutter": case "shutter closeshutter": MoveShutter(1); break;
                case "dome shutterstatus": case "shutter shutterstatus": reply = ShutterStatus(); break;
                case "dome getshutterenable": case "shutter getshutterenable": reply = 1; break;
                case "dome getshutterbattery": case "shutter getshutterbattery": reply = 1; break;
                default: reply = "ERR"; break;
            }
            Console.Error.WriteLine("<- " + message + "  -> " + reply);
            return "!" + command + ":" + Convert.ToString(reply, CultureInfo.InvariantCulture) + "#";
        }

        // The next message of an update, after the chunk just received (null: at its start).
        static string Ota(byte[] chunk)
        {
            if (chunk != null)
            {
                int crc = chunk.Length == size + 2 ? Crc16(chunk, size) : -1;
                bool good = crc == (chunk[chunk.Length - 2] | chunk[chunk.Length - 1] << 8);
                Console.Error.WriteLine("<- " + chunk.Length + " bytes at " + offset + (good ? ", CRC good" : ", CRC bad"));
                if (good)
                {
                    Array.Copy(chunk, 0, image, offset, size);
                    offset += size;
                    tries = 0;
                }
                else if (++tries == MaxTries)
                {
                    image = null;
                    return "!seletek ignore#";
                }
            }
            if (offset == image.Length)
            {
                Console.Error.WriteLine("firmware received: " + image.Length + " bytes, CRC " + Crc16(image, image.Length).ToString("X4"));
                image = null;
                return "!seletek echo#";
            }
            size = Math.Min(ChunkSize, image.Length - offset);
            return "!From " + offset + " size " + size + "#";
        }

        static int Crc16(byte[] data, int count)
        {
            int crc = 0xFFFF;
            for (int i = 0; i < count; i++)
            {
                crc ^= data[i] << 8;
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 0x8000) != 0 ? (crc << 1 ^ 0x1021) & 0xFFFF : crc << 1 & 0xFFFF;
            }
            return crc;
        }
    }
}
