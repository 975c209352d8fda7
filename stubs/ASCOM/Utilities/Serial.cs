// Stand-in for ASCOM.Utilities.Serial (ASCOM Platform) and its enums: drives System.IO.Ports.SerialPort.
// Only the members that the project's drivers call.
//
// Port names: a Windows name "COMn" opens /dev/ttyUSB<n-1> (COM1 -> /dev/ttyUSB0, COM10 -> /dev/ttyUSB9);
// any other name (a path such as /dev/ttyACM0 or /dev/pts/3) is opened as it is. AvailableCOMPorts gives
// the ports the system has, /dev/ttyUSB<k> shown back as COM<k+1>.
// A pseudo-terminal (a device stand-in behind socat) has no modem lines: run with
// LD_PRELOAD=bin/libptyserial.so (stubs/native/ptyserial.c) so that SerialPort opens one.
// Text goes out and comes in as ISO-8859-1, one byte a character, so every byte value passes.
// A reader thread queues what arrives; a read that gets no (complete) answer within ReceiveTimeoutMs
// throws System.TimeoutException (its message starts "Timed out", which drivers test for).
using System;
using System.Collections.Concurrent;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace ASCOM.Utilities
{
    public enum SerialSpeed
    {
        ps300 = 300, ps1200 = 1200, ps2400 = 2400, ps4800 = 4800, ps9600 = 9600, ps14400 = 14400, ps19200 = 19200,
        ps28800 = 28800, ps38400 = 38400, ps57600 = 57600, ps115200 = 115200
    }

    // Same numbers as System.IO.Ports.Parity / StopBits / Handshake.
    public enum SerialParity { None = 0, Odd = 1, Even = 2, Mark = 3, Space = 4 }

    public enum SerialStopBits { None = 0, One = 1, Two = 2, OnePointFive = 3 }

    public enum SerialHandshake { None = 0, XonXoff = 1, RequestToSend = 2, RequestToSendXonXoff = 3 }

    public class Serial : IDisposable
    {
        static readonly Encoding Text = Encoding.GetEncoding(28591);
        readonly object sync = new object();
        readonly object arrived = new object();   // the reader's take of what came in, and ClearBuffers
        readonly SerialPort port = new SerialPort { BaudRate = 9600, DtrEnable = true };
        string portName = "COM1";
        BlockingCollection<byte> input;      // filled by the reader thread
        Thread reader;
        volatile bool reading;

        /// <summary>File that every Serial of this process traces into ("" = no trace); set through Util.SerialTraceFile.</summary>
        internal static string TraceFile = "";

        /// <summary>The device path that a port name opens (see the rule at the top of this file).</summary>
        public static string DevicePath(string name)
        {
            Match m = Regex.Match(name ?? "", @"^\s*COM(\d+)\s*$", RegexOptions.IgnoreCase);
            return m.Success ? "/dev/ttyUSB" + (int.Parse(m.Groups[1].Value) - 1) : name;
        }

        public string PortName
        {
            get => portName;
            set => portName = value;
        }

        /// <summary>The n of "COMn" (or of /dev/ttyUSB(n-1)).</summary>
        public int Port
        {
            get
            {
                Match m = Regex.Match(DevicePath(portName), @"^/dev/ttyUSB(\d+)$");
                return m.Success ? int.Parse(m.Groups[1].Value) + 1 : 0;
            }
            set => portName = "COM" + value;
        }

        public string[] AvailableCOMPorts =>
            SerialPort.GetPortNames().Select(p =>
            {
                Match m = Regex.Match(p, @"^/dev/ttyUSB(\d+)$");
                return m.Success ? "COM" + (int.Parse(m.Groups[1].Value) + 1) : p;
            }).OrderBy(p => p.StartsWith("COM") ? p.Length : 99).ThenBy(p => p).ToArray();

        public SerialSpeed Speed { get => (SerialSpeed)port.BaudRate; set => port.BaudRate = (int)value; }
        public int DataBits { get => port.DataBits; set => port.DataBits = value; }
        public SerialParity Parity { get => (SerialParity)port.Parity; set => port.Parity = (Parity)value; }
        public SerialStopBits StopBits { get => (SerialStopBits)port.StopBits; set => port.StopBits = (StopBits)value; }
        public SerialHandshake Handshake { get => (SerialHandshake)port.Handshake; set => port.Handshake = (Handshake)value; }
        public bool DTREnable { get => port.DtrEnable; set => port.DtrEnable = value; }
        public bool RTSEnable { get => port.RtsEnable; set => port.RtsEnable = value; }

        /// <summary>Receive timeout in seconds.</summary>
        public int ReceiveTimeout { get => ReceiveTimeoutMs / 1000; set => ReceiveTimeoutMs = value * 1000; }

        public int ReceiveTimeoutMs { get; set; } = 5000;

        public bool Connected
        {
            get => port.IsOpen;
            set
            {
                lock (sync)
                {
                    if (value == Connected) return;
                    if (value) Open(); else Close();
                }
            }
        }

        void Open()
        {
            string path = DevicePath(portName);
            port.PortName = path;
            port.Open();
            input = new BlockingCollection<byte>();
            reading = true;
            reader = new Thread(Read) { IsBackground = true, Name = "Serial " + path };
            reader.Start();
            Trace("Connected", "opened " + path + " at " + port.BaudRate);
        }

        void Close()
        {
            reading = false;
            reader?.Join(1000);
            port.Close();
            Trace("Connected", "closed " + port.PortName);
        }

        // Reader thread: takes what has arrived every few milliseconds, under the lock that ClearBuffers takes, so
        // that nothing which came in before a clear is queued after it (as DiscardInBuffer drops it on Windows).
        void Read()
        {
            var buf = new byte[256];
            while (reading)
            {
                int n = 0;
                lock (arrived)
                {
                    try { if (port.BytesToRead > 0) n = port.Read(buf, 0, buf.Length); }
                    catch (IOException) when (port.IsOpen) { }
                    catch (Exception) { break; }   // closed: later reads time out
                    for (int i = 0; i < n; i++) input.Add(buf[i]);
                }
                if (n == 0) Thread.Sleep(5);
            }
        }

        public void ClearBuffers()
        {
            lock (sync)
            lock (arrived)
            {
                // What Transmit wrote counts as sent: only what came in is dropped (a pty would lose
                // a command that the device side has not read yet).
                if (port.IsOpen) port.DiscardInBuffer();
                while (input != null && input.TryTake(out _)) { }
            }
        }

        public void Transmit(string Data) => TransmitBinary(Text.GetBytes(Data ?? ""));

        public void TransmitBinary(byte[] Data)
        {
            lock (sync)
            {
                CheckConnected();
                Trace("Transmit", Text.GetString(Data));
                port.Write(Data, 0, Data.Length);
            }
        }

        void CheckConnected()
        {
            if (!Connected) throw new NotConnectedException("Serial port " + portName + " is not connected");
        }

        // One byte, waiting at most until the deadline.
        byte Next(DateTime deadline)
        {
            CheckConnected();
            int ms = Math.Max(0, (int)(deadline - DateTime.UtcNow).TotalMilliseconds);
            if (!input.TryTake(out byte b, ms)) throw new TimeoutException("Timed out: serial port " + portName + " gave no answer within " + ReceiveTimeoutMs + " ms");
            return b;
        }

        DateTime Deadline => DateTime.UtcNow.AddMilliseconds(ReceiveTimeoutMs);

        /// <summary>At least one character: the first one to arrive and all that are waiting after it.</summary>
        public string Receive()
        {
            lock (sync)
            {
                var data = new StringBuilder();
                data.Append((char)Next(Deadline));
                while (input.TryTake(out byte b)) data.Append((char)b);
                Trace("Receive", data.ToString());
                return data.ToString();
            }
        }

        public byte ReceiveByte()
        {
            lock (sync)
            {
                byte b = Next(Deadline);
                Trace("ReceiveByte", b.ToString("X2"));
                return b;
            }
        }

        public string ReceiveCounted(int Count) => Text.GetString(ReceiveCountedBinary(Count));

        public byte[] ReceiveCountedBinary(int Count)
        {
            lock (sync)
            {
                DateTime deadline = Deadline;
                var data = new byte[Count];
                for (int i = 0; i < Count; i++) data[i] = Next(deadline);
                Trace("ReceiveCounted", Text.GetString(data));
                return data;
            }
        }

        /// <summary>Everything up to and including the terminator.</summary>
        public string ReceiveTerminated(string Terminator) => Text.GetString(ReceiveTerminatedBinary(Text.GetBytes(Terminator ?? "")));

        public byte[] ReceiveTerminatedBinary(byte[] TerminatorBytes)
        {
            if (TerminatorBytes == null || TerminatorBytes.Length == 0) throw new Exceptions.InvalidValueException("ReceiveTerminated: empty terminator");
            lock (sync)
            {
                DateTime deadline = Deadline;
                var data = new System.Collections.Generic.List<byte>();
                int t = TerminatorBytes.Length;
                do data.Add(Next(deadline));
                while (data.Count < t || !data.Skip(data.Count - t).SequenceEqual(TerminatorBytes));
                Trace("ReceiveTerminated", Text.GetString(data.ToArray()));
                return data.ToArray();
            }
        }

        /// <summary>Writes a line into the serial trace file when the trace is on.</summary>
        public void LogMessage(string Caller, string Message) => Trace(Caller, Message);

        static readonly object traceLock = new object();

        static void Trace(string caller, string message)
        {
            string file = TraceFile;
            if (file == "") return;
            lock (traceLock)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)));
                File.AppendAllText(file, DateTime.Now.ToString("HH:mm:ss.fff") + " " + (caller ?? "").PadRight(20) + " " + message + Environment.NewLine);
            }
        }

        public void Dispose()
        {
            Connected = false;
            port.Dispose();
        }
    }
}
