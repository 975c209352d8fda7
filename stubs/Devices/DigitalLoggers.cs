// Stand-in for a Digital Loggers web power switch on the LAN (not the hardware): its REST service, as the
// ASCOM.DigitalLoggers1.Switch driver calls it through curl, with 8 outlets that each keep a name and an on/off
// state. A request without HTTP Basic credentials (curl -u user:pass) for this switch's user and password gets
// 401 "Unauthorized"; a PUT without an X-CSRF header gets 403; an unknown path or outlet gets 404.
//   GET /restapi/relay/outlets/all;/name/              -> ["Outlet 1",...]
//   GET /restapi/relay/outlets/<0-7>/state/            -> true | false
//   PUT /restapi/relay/outlets/<0-7>/state/ value=...  -> 204, the outlet switched
//   mono bin/Devices.exe digitalloggers [port=18073] [user=admin] [password=1234] [states=00000000]   (127.0.0.1)
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace Devices
{
    [Device("digitalloggers")]
    static class DigitalLoggers
    {
        static readonly string[] names = Enumerable.Range(1, 8).Select(n => "Outlet " + n).ToArray();
        static readonly bool[] on = new bool[8];

        public static void Run(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18073;
            string credentials = (args.Length > 1 ? args[1] : "admin") + ":" + (args.Length > 2 ? args[2] : "1234");
            string states = args.Length > 3 ? args[3] : "";
            for (int i = 0; i < states.Length && i < 8; i++) on[i] = states[i] == '1';
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.Error.WriteLine("web switch on 127.0.0.1:" + port + ", outlets " + string.Concat(on.Select(o => o ? '1' : '0')));
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                HttpListenerRequest request = context.Request;
                string body;
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
                string authorization = request.Headers["Authorization"] ?? "";
                bool authorized = authorization == "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials));
                int status = 200;
                string reply = Answer(request.HttpMethod, Uri.UnescapeDataString(request.RawUrl), body, authorized, request.Headers["X-CSRF"] != null, ref status);
                Console.Error.WriteLine(request.HttpMethod + " " + request.RawUrl + (body == "" ? "" : " " + body) + " -> " + status + " " + reply.Trim());
                byte[] bytes = Encoding.UTF8.GetBytes(reply);
                context.Response.StatusCode = status;
                if (status == 401) context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"Power Controller\"");
                if (status == 200) context.Response.ContentType = "application/json";
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        static string Answer(string method, string path, string body, bool authorized, bool csrf, ref int status)
        {
            if (!authorized) { status = 401; return "Unauthorized\n"; }
            if (method == "GET" && path == "/restapi/relay/outlets/all;/name/")
                return "[" + string.Join(",", names.Select(n => "\"" + n + "\"")) + "]\n";
            Match m = Regex.Match(path, "^/restapi/relay/outlets/([0-7])/state/$");
            if (!m.Success) { status = 404; return "Not Found\n"; }
            int outlet = int.Parse(m.Groups[1].Value);
            if (method == "GET") return (on[outlet] ? "true" : "false") + "\n";
            if (method != "PUT") { status = 405; return "Method Not Allowed\n"; }
            if (!csrf) { status = 403; return "Forbidden\n"; }
            Match value = Regex.Match(body, "(^|&)value=(true|false)($|&)");
            if (!value.Success) { status = 400; return "Bad Request\n"; }
            on[outlet] = value.Groups[2].Value == "true";
            status = 204;
            return "";
        }
    }
}
