// Stand-in for the camera web server on a Raspberry Pi (not the hardware): answers the HTTP requests of the
// ASCOM.RPI_Camera_V3.Camera driver. "/" answers 200 (the server is up). "/capture?duration=&width=&height=&bin=
// &mode=&gain=&awb=&format=[&fits=1]" waits the exposure time, then answers a picture of width x height: a diagonal
// gradient, dark at the top left, whose brightest level is 100 x duration (s) x gain x bin² with mode "off", and 128
// with the other modes, which expose by themselves. The scene is lit warm (red 0.9, green 1, blue 0.6 of the level);
// the white balance scales red and blue ("off" not at all, "auto" and "greyworld" to grey). The picture is bmp, png
// or jpg, as asked; with fits=1 it is converted to FITS (8 bits, three planes red, green, blue, the bottom row first).
// A value it can't take gets 400 and its reason.
//   mono bin/Devices.exe rpicamera [port=18037]      (listens on 127.0.0.1)
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace Devices
{
    [Device("rpicamera")]
    static class RpiCamera
    {
        static readonly string[] modes = { "auto", "fireworks", "off", "night", "nightpreview", "raw", "verylong" };

        // Red and blue gains of each white balance.
        static readonly Dictionary<string, double[]> balances = new Dictionary<string, double[]>
        {
            { "off", new[] { 1.0, 1.0 } }, { "auto", new[] { 1 / 0.9, 1 / 0.6 } }, { "greyworld", new[] { 1 / 0.9, 1 / 0.6 } },
            { "sun", new[] { 1.1, 1.5 } }, { "cloud", new[] { 1.2, 1.4 } }, { "shade", new[] { 1.25, 1.3 } },
            { "flash", new[] { 1.1, 1.6 } }, { "tungsten", new[] { 0.8, 2.2 } }, { "incandescent", new[] { 0.85, 2.0 } },
            { "fluorescent", new[] { 0.95, 1.8 } }, { "horizon", new[] { 0.75, 2.4 } },
        };

        static readonly Dictionary<string, ImageFormat> formats = new Dictionary<string, ImageFormat>
        {
            { "bmp", ImageFormat.Bmp }, { "png", ImageFormat.Png }, { "jpg", ImageFormat.Jpeg },
        };

        public static void Run(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18037;
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.Error.WriteLine("rpicamera on 127.0.0.1:" + port);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                string type = "text/plain";
                byte[] body;
                try
                {
                    body = Answer(context.Request, ref type);
                }
                catch (ArgumentException e)
                {
                    context.Response.StatusCode = 400;
                    body = Encoding.UTF8.GetBytes(e.Message);
                }
                Console.Error.WriteLine("<- " + context.Request.Url.PathAndQuery + "\n-> " + context.Response.StatusCode + " " +
                    (type == "text/plain" ? Encoding.UTF8.GetString(body) : type + ", " + body.Length + " bytes"));
                try
                {
                    context.Response.ContentType = type;
                    context.Response.ContentLength64 = body.Length;
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
                catch (Exception e) when (e is IOException || e is HttpListenerException)
                {
                    Console.Error.WriteLine("   the driver hung up: " + e.Message);
                }
            }
        }

        static byte[] Answer(HttpListenerRequest request, ref string type)
        {
            if (request.Url.AbsolutePath == "/") return Encoding.UTF8.GetBytes("Raspberry Pi camera server");
            if (request.Url.AbsolutePath != "/capture") throw new ArgumentException("no such page: " + request.Url.AbsolutePath);
            var q = request.QueryString;
            double duration = Number(q["duration"], "duration", 0, 240);
            int width = (int)Number(q["width"], "width", 1, 4056), height = (int)Number(q["height"], "height", 1, 3040);
            int bin = (int)Number(q["bin"], "bin", 1, 4);
            double gain = Number(q["gain"], "gain", 1, 16);
            string mode = q["mode"], awb = q["awb"], format = q["format"];
            if (Array.IndexOf(modes, mode) < 0) throw new ArgumentException("unknown exposure mode: " + mode);
            if (awb == null || !balances.ContainsKey(awb)) throw new ArgumentException("unknown white balance: " + awb);
            if (format == null || !formats.ContainsKey(format)) throw new ArgumentException("unknown format: " + format);

            Thread.Sleep((int)(duration * 1000));
            double level = mode == "off" ? 100 * duration * gain * bin * bin : 128;
            double[] colour = { 0.9 * balances[awb][0], 1, 0.6 * balances[awb][1] };
            byte[] rgb = new byte[width * height * 3];
            for (int y = 0; y < height; y++)
                for (int x = 0; x < width; x++)
                    for (int c = 0; c < 3; c++)
                        rgb[(y * width + x) * 3 + c] = (byte)Math.Min(255, Math.Round(level * colour[c] * (x + y) / Math.Max(1, width + height - 2)));

            byte[] file;
            using (var bitmap = new Bitmap(width, height, PixelFormat.Format24bppRgb))
            {
                Copy(bitmap, rgb, true);
                using (var stream = new MemoryStream())
                {
                    bitmap.Save(stream, formats[format]);
                    file = stream.ToArray();
                }
            }
            type = format == "jpg" ? "image/jpeg" : "image/" + format;
            if (q["fits"] != "1") return file;

            using (var bitmap = new Bitmap(new MemoryStream(file))) Copy(bitmap, rgb, false);   // as the file holds it
            type = "application/fits";
            return Fits(rgb, width, height);
        }

        static double Number(string text, string name, double min, double max)
        {
            double value;
            if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out value) || value < min || value > max)
                throw new ArgumentException(name + " must be " + min + " to " + max + ": " + text);
            return value;
        }

        // rgb (red, green, blue a pixel, rows top first) into the bitmap, or out of it.
        static void Copy(Bitmap bitmap, byte[] rgb, bool into)
        {
            BitmapData bits = bitmap.LockBits(new Rectangle(0, 0, bitmap.Width, bitmap.Height), into ? ImageLockMode.WriteOnly : ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            byte[] row = new byte[bitmap.Width * 3];
            for (int y = 0; y < bitmap.Height; y++)
            {
                if (!into) Marshal.Copy(bits.Scan0 + y * bits.Stride, row, 0, row.Length);
                for (int i = 0; i < row.Length; i += 3)
                    for (int c = 0; c < 3; c++)
                        if (into) row[i + 2 - c] = rgb[y * row.Length + i + c];
                        else rgb[y * row.Length + i + c] = row[i + 2 - c];
                if (into) Marshal.Copy(row, 0, bits.Scan0 + y * bits.Stride, row.Length);
            }
            bitmap.UnlockBits(bits);
        }

        static byte[] Fits(byte[] rgb, int width, int height)
        {
            var header = new StringBuilder();
            foreach (string card in new[] { "SIMPLE  =                    T", "BITPIX  =                    8", "NAXIS   =                    3",
                "NAXIS1  = " + width.ToString().PadLeft(20), "NAXIS2  = " + height.ToString().PadLeft(20), "NAXIS3  =                    3", "END" })
                header.Append(card.PadRight(80));
            header.Append(' ', (2880 - header.Length % 2880) % 2880);
            int planes = width * height * 3;
            byte[] file = new byte[header.Length + (planes + 2879) / 2880 * 2880];
            Encoding.ASCII.GetBytes(header.ToString(), 0, header.Length, file, 0);
            for (int c = 0; c < 3; c++)
                for (int y = 0; y < height; y++)
                    for (int x = 0; x < width; x++)
                        file[header.Length + (c * height + height - 1 - y) * width + x] = rgb[(y * width + x) * 3 + c];
            return file;
        }
    }
}
