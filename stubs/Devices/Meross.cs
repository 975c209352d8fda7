// Stand-in for a Meross smart plug on the LAN (not the hardware): answers the signed JSON requests that the
// ASCOM.Meross.Switch driver posts to /config, keeping on/off per channel. A request whose sign is not
// md5hex(messageId + key + timestamp) for this plug's key, a namespace it does not serve or a channel it does
// not have gets a header "code" other than 200. A plug answers ToggleX and System.All (digest.togglex, a list);
// a "legacy" plug answers Toggle and System.All (digest.toggle) instead.
//   mono bin/Devices.exe meross [port=18089] [key=""] [channels=4] [legacy]     (listens on 127.0.0.1)
using System;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace Devices
{
    [Device("meross")]
    static class Meross
    {
        static string key = "";
        static bool[] on;
        static bool legacy;

        public static void Run(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18089;
            key = args.Length > 1 ? args[1] : "";
            on = new bool[args.Length > 2 ? int.Parse(args[2]) : 4];
            legacy = args.Contains("legacy");
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.Error.WriteLine("meross plug on 127.0.0.1:" + port + ", " + on.Length + " channels" + (legacy ? ", legacy" : ""));
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                string request;
                using (var reader = new System.IO.StreamReader(context.Request.InputStream, Encoding.UTF8)) request = reader.ReadToEnd();
                string reply = Answer(request);
                Console.Error.WriteLine("<- " + request + "\n-> " + reply);
                byte[] bytes = Encoding.UTF8.GetBytes(reply);
                context.Response.ContentType = "application/json";
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        static string Field(string json, string name)
        {
            Match m = Regex.Match(json, "\"" + name + "\":(\"(?<v>[^\"]*)\"|(?<v>-?\\d+))");
            return m.Success ? m.Groups["v"].Value : null;
        }

        static string Answer(string request)
        {
            string id = Field(request, "messageId"), ns = Field(request, "namespace"), method = Field(request, "method");
            string timestamp = Field(request, "timestamp"), sign = Field(request, "sign");
            string header = "\"messageId\":\"" + id + "\",\"namespace\":\"" + ns + "\",\"payloadVersion\":1,\"timestamp\":" + timestamp;
            Func<int, string, string> error = (code, message) =>
                "{\"header\":{" + header + ",\"method\":\"ERROR\",\"code\":" + code + ",\"message\":\"" + message + "\"},\"payload\":{}}";
            if (sign != Md5Hex(id + key + timestamp)) return error(401, "sign error");

            string channelText = Field(request, "channel"), onoff = Field(request, "onoff");
            int channel = channelText == null ? 0 : int.Parse(channelText);
            if (channel < 0 || channel >= on.Length) return error(404, "no channel " + channel);
            string item = legacy && ns == "Appliance.Control.ToggleX" || !legacy && ns == "Appliance.Control.Toggle" ? null
                : ns == "Appliance.Control.ToggleX" ? "togglex" : ns == "Appliance.Control.Toggle" ? "toggle" : null;
            string payload;
            if (ns == "Appliance.System.All" && method == "GET")
            {
                string digest = legacy ? "\"toggle\":" + State(0)
                    : "\"togglex\":[" + string.Join(",", Enumerable.Range(0, on.Length).Select(State)) + "]";
                payload = "{\"all\":{\"digest\":{" + digest + "}}}";
            }
            else if (item != null && method == "GET")
                payload = "{\"" + item + "\":" + State(channel) + "}";
            else if (item != null && method == "SET" && onoff != null)
            {
                on[channel] = onoff != "0";
                payload = "{}";
            }
            else return error(400, "not served: " + method + " " + ns);
            return "{\"header\":{" + header + ",\"method\":\"" + method + "ACK\"},\"payload\":" + payload + "}";
        }

        static string State(int channel) => "{\"channel\":" + channel + ",\"onoff\":" + (on[channel] ? 1 : 0) + "}";

        static string Md5Hex(string text)
        {
            using (MD5 md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(b => b.ToString("x2")));
        }
    }
}
