/*
 * ReadProfile loads the settings from the ASCOM Profile into static fields, and Connected only
 * succeeds after a GET of "/" to the Pi goes through. StartExposure then builds a capture query
 * from those fields and runs Get and Decode on a background Task. Decode turns the reply, either
 * FITS or a bitmap format, into an [x, y, colour] integer array of the requested region.
 * CameraState, ImageReady and ImageArray all read the status of that one task. LogMessage writes
 * to the TraceLogger and, while it is open, to a debug form that runs its own message loop on a
 * separate STA thread.
 */
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ASCOM.RPI_Camera_V3
{
    /// <summary>
    /// The camera driver that the setup dialog and the debug console belong to: a Raspberry Pi HQ
    /// camera behind a web server on the Pi. The settings that the dialog edits live in the static
    /// fields below and in the ASCOM Profile. Each exposure is one HTTP request that carries them:
    ///   GET http://address:port/capture?duration=1.5&amp;width=2028&amp;height=1520&amp;bin=2&amp;mode=off&amp;gain=2.5&amp;awb=off&amp;format=png[&amp;fits=1]
    /// (duration in seconds, width and height of the binned picture). The reply is the picture in
    /// that format, or with fits=1 the Pi's FITS file of it (8 bits, three colour planes); an error
    /// is a status other than 200 with its reason as text. Connecting asks for "/" and wants 200.
    /// </summary>
    [Guid("6f0eef9b-29a8-4270-ab66-1f813b7cd197")]
    [ProgId("ASCOM.RPI_Camera_V3.Camera")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera
    {
        /// <summary>
        /// Device name under which ReadProfile and WriteProfile store every setting.
        /// </summary>
        internal static string driverID = "ASCOM.RPI_Camera_V3.Camera";
        private static string driverDescription = "ASCOM Camera Driver for RPI_Camera_V3";

        // The settings, as the setup dialog reads and writes them.
        internal static string cameraIP = "";
        /// <summary>
        /// ReadProfile reads this with Convert.ToUInt16, which throws for a stored value outside
        /// 0..65535.
        /// </summary>
        internal static UInt16 cameraPort = 80;
        internal static int cameraBinning = 1;              // 1..4
        internal static string cameraExposure = "off";      // exposure mode, lower case
        internal static float cameraAnalogGain = 1f;        // 1..16
        internal static string cameraAWB = "off";           // white balance, lower case
        /// <summary>
        /// StartExposure indexes imageFormats with it, so 0, 1 and 2 give bmp, png and jpg; the
        /// default 2 asks for jpg.
        /// </summary>
        internal static UInt16 cameraType = 2;              // index into imageFormats
        internal static string cameraApp = "other";
        internal static bool cameraConvertFits = false;
        internal static bool cameraDebug = false;
        /// <summary>
        /// ReadProfile sets Enabled from the "Trace Level" Profile value.
        /// </summary>
        internal static TraceLogger tl = new TraceLogger("", "RPI_Camera_V3");

        private static readonly string[] imageFormats = { "bmp", "png", "jpg" };
        /// <summary>
        /// Binned frame sizes are these divided by the binning with integer division, so bin 3
        /// gives 1352x1013 (3040/3 truncated).
        /// </summary>
        private const int sensorWidth = 4056, sensorHeight = 3040;   // the HQ camera's sensor

        /// <summary>
        /// Static, so all Camera instances share one console. It is set on the console thread once
        /// the form is shown and cleared by CloseDebugConsole.
        /// </summary>
        private static debugForm debugConsole;
        private bool connectedState;
        /// <summary>
        /// Task of the running or last exposure. It is null until the first StartExposure.
        /// </summary>
        private Task exposure;
        /// <summary>
        /// Written by the exposure task and handed out only after that task has run to completion.
        /// </summary>
        private int[,,] image;

        public Camera()
        {
            // The profile is read first so that tl.Enabled already reflects "Trace Level" when the
            // first line is logged.
            ReadProfile();
            LogMessage("Camera", "Starting initialisation");
        }

        #region Common properties and methods
        public string Name => "RPI_Camera_V3";
        public string Description => driverDescription;
        public string DriverInfo => driverDescription + ", version 1.7.3";
        public string DriverVersion => "1.7";
        public short InterfaceVersion => 2;

        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                if (F.ShowDialog() == DialogResult.OK)
                {
                    // The Profile is written only on OK; a cancelled dialog saves nothing and
                    // leaves the region alone.
                    WriteProfile();
                    // For example, bin 2 gives a region of 2028x1520 starting at 0,0.
                    NumX = CameraXSize / BinX;      // the binning may have changed
                    NumY = CameraYSize / BinY;
                    StartX = StartY = 0;
                }
            }
        }

        public bool Connected
        {
            get { return connectedState; }
            set
            {
                LogMessage("Connected", "Set " + value);
                if (!value)
                {
                    connectedState = false;
                    CloseDebugConsole();
                    return;
                }
                // Connecting while already connected sends no second probe.
                if (connectedState)
                {
                    return;
                }
                // The console opens before the probe, so the probe's own log lines appear in it.
                if (cameraDebug)
                {
                    ShowDebugConsole();
                }
                try
                {
                    // Uses a 5 s timeout. A bad address, an unreachable server or an error status
                    // all throw out of here, and connectedState then stays false.
                    Get("/", 5000);
                }
                catch
                {
                    CloseDebugConsole();    // not connected: the console goes with the failed connect
                    throw;
                }
                connectedState = true;
                // Each successful connect resets the region to the whole binned frame.
                NumX = CameraXSize / BinX;
                NumY = CameraYSize / BinY;
                StartX = StartY = 0;
            }
        }

        public void Dispose()
        {
            Connected = false;
        }
        #endregion

        #region ICamera implementation
        public int CameraXSize => sensorWidth;
        public int CameraYSize => sensorHeight;
        public short MaxBinX => 4;
        public short MaxBinY => 4;
        public bool CanAsymmetricBin => false;
        public SensorType SensorType => SensorType.Color;
        /// <summary>
        /// Samples are single bytes, as copied by Decode.
        /// </summary>
        public int MaxADU => 255;

        /// <summary>
        /// The binning of the setup dialog: the client's setting overwrites it, and the region
        /// becomes the whole binned picture.
        /// </summary>
        public short BinX
        {
            // Reads the shared static, so a binning changed in setup or loaded from the Profile
            // shows up here.
            get { return (short)cameraBinning; }
            set
            {
                LogMessage("BinX", "Set " + value);
                if (value < 1 || value > MaxBinX)
                {
                    throw new InvalidValueException("BinX", value.ToString(), "1 to " + MaxBinX);
                }
                cameraBinning = value;
                // For example, a value of 4 gives 1014x760.
                NumX = CameraXSize / value;
                NumY = CameraYSize / value;
                StartX = StartY = 0;
            }
        }

        /// <summary>
        /// BinY mirrors BinX because binning is symmetric, so setting BinY changes both.
        /// </summary>
        public short BinY
        {
            get { return BinX; }
            set { BinX = value; }
        }

        /// <summary>
        /// Region in binned pixels. Nothing checks it until StartExposure.
        /// </summary>
        public int StartX { get; set; }
        public int StartY { get; set; }
        public int NumX { get; set; }
        public int NumY { get; set; }

        /// <summary>
        /// The analog gain of the setup dialog, in whole steps.
        /// </summary>
        public short Gain
        {
            // Math.Round rounds halves to even, so a dialog gain of 2.5 reads as 2 and 3.5 reads
            // as 4.
            get { return (short)Math.Round(cameraAnalogGain); }
            set
            {
                LogMessage("Gain", "Set " + value);
                if (value < GainMin || value > GainMax)
                {
                    throw new InvalidValueException("Gain", value.ToString(), GainMin + " to " + GainMax);
                }
                cameraAnalogGain = value;
            }
        }

        public short GainMin => 1;
        public short GainMax => 16;

        public CameraStates CameraState
        {
            get
            {
                CheckConnected("CameraState");
                // Idle before any exposure and after a successful one. A faulted task gives
                // cameraError; any other status counts as exposing.
                if (exposure == null || exposure.Status == TaskStatus.RanToCompletion)
                {
                    return CameraStates.cameraIdle;
                }
                return exposure.IsFaulted ? CameraStates.cameraError : CameraStates.cameraExposing;
            }
        }

        /// <summary>
        /// Set when the exposure starts, before the picture arrives.
        /// </summary>
        public double LastExposureDuration { get; private set; }

        /// <summary>
        /// Asks the Pi for a picture with the current settings; the request runs while the Pi
        /// exposes. The Pi's camera has no shutter, so a dark frame is taken as a light one.
        /// </summary>
        public void StartExposure(double Duration, bool Light)
        {
            CheckConnected("StartExposure");
            LogMessage("StartExposure", Duration + " s, light " + Light);
            // A zero duration is accepted.
            if (Duration < 0)
            {
                throw new InvalidValueException("StartExposure", Duration.ToString(), "0 seconds or more");
            }
            int width = CameraXSize / BinX, height = CameraYSize / BinY;
            // The region is checked against the binned frame. At bin 2, StartX 1000 with NumX 1100
            // ends at 2100, which is past 2028, so it is rejected.
            if (StartX < 0 || StartY < 0 || NumX < 1 || NumY < 1 || StartX + NumX > width || StartY + NumY > height)
            {
                throw new InvalidValueException("StartExposure", StartX + "," + StartY + " " + NumX + "x" + NumY, "inside " + width + "x" + height);
            }
            // Only one exposure may run at a time. A finished or faulted task can be replaced.
            if (exposure != null && !exposure.IsCompleted)
            {
                throw new InvalidOperationException("An exposure is already running");
            }
            // InvariantCulture keeps the decimal point as '.', so 1.5 s is sent as duration=1.5
            // whatever the machine's culture. The mode and awb strings are URL-escaped.
            string query = "/capture?duration=" + Duration.ToString(CultureInfo.InvariantCulture) + "&width=" + width + "&height=" + height
                + "&bin=" + cameraBinning + "&mode=" + Uri.EscapeDataString(cameraExposure)
                + "&gain=" + cameraAnalogGain.ToString(CultureInfo.InvariantCulture) + "&awb=" + Uri.EscapeDataString(cameraAWB)
                + "&format=" + imageFormats[cameraType] + (cameraConvertFits ? "&fits=1" : "");
            // Copies the region into locals so that changes to StartX and the others while the
            // task runs don't alter what Decode cuts out.
            int x0 = StartX, y0 = StartY, nx = NumX, ny = NumY;
            // Drops the previous picture before the new task starts.
            image = null;
            LastExposureDuration = Duration;
            // The timeout is 30 s plus the exposure, e.g. 31500 ms for 1.5 s. An exception from
            // Get or Decode faults the task, which CameraState reports as cameraError.
            exposure = Task.Run(() => { image = Decode(Get(query, 30000 + (int)(Duration * 1000)), x0, y0, nx, ny); });
        }

        public bool ImageReady
        {
            get
            {
                CheckConnected("ImageReady");
                return exposure != null && exposure.Status == TaskStatus.RanToCompletion;
            }
        }

        /// <summary>
        /// The region of the last picture, [x, y, colour] with red, green and blue.
        /// </summary>
        public object ImageArray
        {
            get
            {
                // Rethrows the task's first inner exception, so the caller gets the
                // NotConnectedException or DriverException itself rather than an
                // AggregateException.
                if (exposure != null && exposure.IsFaulted)
                {
                    throw exposure.Exception.InnerException;
                }
                if (!ImageReady)
                {
                    throw new InvalidOperationException("No image is ready");
                }
                // Hands out the driver's own array.
                return image;
            }
        }
        #endregion

        #region Private methods
        private void CheckConnected(string message)
        {
            if (!connectedState)
            {
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// One request to the camera server on the Pi; the body of its reply.
        /// </summary>
        private static byte[] Get(string pathAndQuery, int timeout)
        {
            IPAddress address;
            if (!IPAddress.TryParse(cameraIP, out address) || address.Equals(IPAddress.Any))
            {
                throw new NotConnectedException("No valid IP address of the Raspberry Pi: set it in the setup dialog");
            }
            string url = "http://" + cameraIP + ":" + cameraPort + pathAndQuery;
            LogMessage("Get", url);
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            // Setting Proxy to null makes the request go straight to the Pi without looking up a
            // system proxy.
            request.Proxy = null;
            // The same limit applies to getting the response and to each read of the body.
            request.Timeout = request.ReadWriteTimeout = timeout;
            try
            {
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                using (MemoryStream body = new MemoryStream())
                {
                    // The whole body is buffered in memory before it is returned.
                    response.GetResponseStream().CopyTo(body);
                    LogMessage("Get", (int)response.StatusCode + " " + response.ContentType + ", " + body.Length + " bytes");
                    return body.ToArray();
                }
            }
            catch (WebException e)
            {
                HttpWebResponse error = e.Response as HttpWebResponse;
                // A WebException with no response means the server was unreachable or timed out.
                // One with a response carries an error status, and its body text becomes the
                // DriverException message.
                if (error == null)
                {
                    LogMessage("Get", e.Message);
                    throw new NotConnectedException("No camera server at " + url + ": " + e.Message);
                }
                string reason = new StreamReader(error.GetResponseStream()).ReadToEnd();
                LogMessage("Get", (int)error.StatusCode + " " + reason);
                throw new DriverException("The camera server refused " + pathAndQuery + ": " + reason);
            }
        }

        /// <summary>
        /// The region x0, y0, nx x ny of a picture, from a bmp, png, jpg or FITS file.
        /// </summary>
        private static int[,,] Decode(byte[] data, int x0, int y0, int nx, int ny)
        {
            int[,,] pixels = new int[nx, ny, 3];
            // A reply is treated as FITS when it holds at least one 2880-byte block and begins
            // with the SIMPLE keyword; anything else goes to Bitmap.
            if (data.Length >= 2880 && Encoding.ASCII.GetString(data, 0, 9) == "SIMPLE  =")
            {
                // Header cards of 80 characters up to END, in blocks of 2880 bytes; then the red,
                // green and blue planes, each of NAXIS2 rows of NAXIS1 bytes, the bottom row first.
                int width = 0, height = 0, pos = 0;
                // Reads 80-byte cards until the END keyword. The NAXIS values are taken from
                // columns 11 to 30, and int.Parse accepts the padding spaces.
                for (; Encoding.ASCII.GetString(data, pos, 8).Trim() != "END"; pos += 80)
                {
                    string card = Encoding.ASCII.GetString(data, pos, 80);
                    if (card.StartsWith("NAXIS1 ")) width = int.Parse(card.Substring(10, 20));
                    if (card.StartsWith("NAXIS2 ")) height = int.Parse(card.Substring(10, 20));
                }
                // Skips to the next 2880-byte boundary after the END card. END at byte 400 gives
                // 2880, and END at byte 3200 gives 5760.
                int start = (pos / 2880 + 1) * 2880;
                if (x0 + nx > width || y0 + ny > height)
                {
                    throw new DriverException("The picture is " + width + "x" + height + ", smaller than the region");
                }
                for (int c = 0; c < 3; c++)
                    for (int y = 0; y < ny; y++)
                        for (int x = 0; x < nx; x++)
                            pixels[x, y, c] = data[start + (c * height + height - 1 - (y0 + y)) * width + x0 + x];
                return pixels;
            }
            // GDI+ decodes the bmp, png or jpg reply.
            using (Bitmap bitmap = new Bitmap(new MemoryStream(data)))
            {
                if (x0 + nx > bitmap.Width || y0 + ny > bitmap.Height)
                {
                    throw new DriverException("The picture is " + bitmap.Width + "x" + bitmap.Height + ", smaller than the region");
                }
                // Only the region is locked, and it is converted to 24 bits per pixel, which
                // stores each pixel in blue, green, red byte order.
                BitmapData bits = bitmap.LockBits(new Rectangle(x0, y0, nx, ny), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
                byte[] row = new byte[nx * 3];
                for (int y = 0; y < ny; y++)
                {
                    // Rows are stepped by Stride rather than nx*3 because Stride may include
                    // padding at the end of each row.
                    Marshal.Copy(bits.Scan0 + y * bits.Stride, row, 0, row.Length);
                    for (int x = 0; x < nx; x++)
                    {
                        // Reorders blue, green, red into the red, green, blue colour index.
                        pixels[x, y, 0] = row[x * 3 + 2];
                        pixels[x, y, 1] = row[x * 3 + 1];
                        pixels[x, y, 2] = row[x * 3];
                    }
                }
                bitmap.UnlockBits(bits);
            }
            return pixels;
        }

        /// <summary>
        /// The debug console runs on a thread of its own while the driver is connected; what the
        /// driver logs is written into it.
        /// </summary>
        private static void ShowDebugConsole()
        {
            // A console that is already open is reused.
            if (debugConsole != null && !debugConsole.IsDisposed)
            {
                return;
            }
            ManualResetEvent shown = new ManualResetEvent(false);
            Thread thread = new Thread(() =>
            {
                try
                {
                    debugForm form = new debugForm();
                    form.DebugFormProperty = form;
                    // debugConsole is assigned only once the form is shown, so LogMessage does not
                    // post to the form before then.
                    form.Shown += (s, e) => { debugConsole = form; shown.Set(); };
                    Application.Run(form);
                }
                catch (Exception e)
                {
                    LogMessage("DebugConsole", e.Message);
                    // Releases the waiting caller even when the form could not be created.
                    shown.Set();
                }
            });
            // As a background thread, it does not keep the process alive.
            thread.IsBackground = true;
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            shown.WaitOne();
        }

        private static void CloseDebugConsole()
        {
            debugForm form = debugConsole;
            // Clearing the field first stops LogMessage from posting to a form that is closing.
            debugConsole = null;
            if (form != null && !form.IsDisposed)
            {
                // Close has to run on the console's own thread. Closing the form ends
                // Application.Run, and with it that thread.
                form.Invoke((Action)form.Close);
            }
        }

        internal static void LogMessage(string identifier, string message)
        {
            tl.LogMessage(identifier, message);
            // The local copy keeps the field from turning null between the check and the call.
            debugForm form = debugConsole;
            if (form != null && !form.IsDisposed)
            {
                // BeginInvoke posts the text without waiting, so logging from any thread never
                // blocks on the console thread.
                form.BeginInvoke((Action)(() => form.textBoxDebug.AppendText(Environment.NewLine + identifier + ": " + message)));
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal static void ReadProfile()
        {
            // Missing values take the defaults given here, while malformed stored values make the
            // Convert and Parse calls throw.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, "Trace Level", string.Empty, "false"));
                cameraIP = driverProfile.GetValue(driverID, "IP Address", string.Empty, "");
                cameraPort = Convert.ToUInt16(driverProfile.GetValue(driverID, "Port", string.Empty, "80"));
                cameraBinning = Convert.ToInt32(driverProfile.GetValue(driverID, "Binning", string.Empty, "1"));
                cameraExposure = driverProfile.GetValue(driverID, "Exposure Mode", string.Empty, "off");
                // Parsed with InvariantCulture to match how WriteProfile formats it.
                cameraAnalogGain = float.Parse(driverProfile.GetValue(driverID, "Analog Gain", string.Empty, "1"), CultureInfo.InvariantCulture);
                cameraAWB = driverProfile.GetValue(driverID, "White Balance", string.Empty, "off");
                cameraType = Convert.ToUInt16(driverProfile.GetValue(driverID, "Image Format", string.Empty, "2"));
                cameraApp = driverProfile.GetValue(driverID, "Application", string.Empty, "other");
                cameraConvertFits = Convert.ToBoolean(driverProfile.GetValue(driverID, "Convert To Fits", string.Empty, "false"));
                cameraDebug = Convert.ToBoolean(driverProfile.GetValue(driverID, "Debug Console", string.Empty, "false"));
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal static void WriteProfile()
        {
            // Every field is stored as text. The booleans are written as True or False, which
            // Convert.ToBoolean reads back.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                driverProfile.WriteValue(driverID, "Trace Level", tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, "IP Address", cameraIP);
                driverProfile.WriteValue(driverID, "Port", cameraPort.ToString());
                driverProfile.WriteValue(driverID, "Binning", cameraBinning.ToString());
                driverProfile.WriteValue(driverID, "Exposure Mode", cameraExposure);
                driverProfile.WriteValue(driverID, "Analog Gain", cameraAnalogGain.ToString(CultureInfo.InvariantCulture));
                driverProfile.WriteValue(driverID, "White Balance", cameraAWB);
                driverProfile.WriteValue(driverID, "Image Format", cameraType.ToString());
                driverProfile.WriteValue(driverID, "Application", cameraApp);
                driverProfile.WriteValue(driverID, "Convert To Fits", cameraConvertFits.ToString());
                driverProfile.WriteValue(driverID, "Debug Console", cameraDebug.ToString());
            }
        }
        #endregion
    }
}
