// Stand-in devices for the drivers: the hardware is not rebuilt here, each device (one file) answers the
// commands that its driver sends from a small state. Start: mono bin/Devices.exe <device> [args...]
// A serial device talks over standard input and output, so that socat links it to a pseudo-terminal that
// the driver opens as its port:
//   socat pty,raw,echo=0,link=/tmp/ttyUSB9 EXEC:"mono bin/Devices.exe <device>"
// A network device listens on 127.0.0.1.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Devices
{
    [AttributeUsage(AttributeTargets.Class)]
    sealed class DeviceAttribute : Attribute
    {
        public DeviceAttribute(string name) { Name = name; }
        public string Name { get; }
    }

    static class Program
    {
        static int Main(string[] args)
        {
            var devices = typeof(Program).Assembly.GetTypes()
                .Select(t => new { Type = t, Attr = t.GetCustomAttribute<DeviceAttribute>() })
                .Where(d => d.Attr != null).ToList();
            var device = args.Length > 0 ? devices.FirstOrDefault(d => d.Attr.Name == args[0]) : null;
            if (device == null)
            {
                Console.Error.WriteLine("usage: Devices.exe <device> [args...]; devices: " + string.Join(", ", devices.Select(d => d.Attr.Name).OrderBy(n => n)));
                return 2;
            }
            device.Type.GetMethod("Run", BindingFlags.Public | BindingFlags.Static).Invoke(null, new object[] { args.Skip(1).ToArray() });
            return 0;
        }
    }

    // A text protocol over standard input/output: each command ends with the terminator; answer gives the
    // reply to write back (null: none).
    static class Text
    {
        public static void Serve(char terminator, Func<string, string> answer)
        {
            Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
            var command = new StringBuilder();
            int b;
            while ((b = input.ReadByte()) >= 0)
            {
                command.Append((char)b);
                if (b != terminator) continue;
                string reply = answer(command.ToString());
                Console.Error.WriteLine("<- " + command + (reply == null ? "" : "  -> " + reply));
                command.Clear();
                if (reply == null) continue;
                byte[] bytes = Encoding.ASCII.GetBytes(reply);
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            }
        }
    }
}
