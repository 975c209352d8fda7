using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using ASCOM.Utilities;

namespace ASCOM.NiteCrawler
{
    /// <summary>
    /// Keeps a per-device count starting at zero.
    /// </summary>
    public class DeviceHardware
    {
        internal int count { get; set; }

        internal DeviceHardware()
        {
            count = 0;
        }
    }

    partial class Serial : ASCOM.Utilities.Serial
    {
        // support multiple connections from the clients

        static bool isConnected = false;

        internal static bool IsConnected { get { return isConnected; } }

        // these are the connections to the serial port driver, _IF_ this driver instatiates the serial driver
        internal static readonly ConcurrentDictionary<Int64, bool> connections = new ConcurrentDictionary<Int64, bool>();

        // connect the driver, true increments the connection count, false decrements it
        internal static void SetConnected(Int64 id, bool value)
        {
            bool success;
            if (value)
            {
                lock (lockObject)
                {
                    // A repeated id is not added twice, so one disconnect removes it regardless of
                    // how many connects it made.
                    success = connections.TryAdd(id, true);
                    Log.Message("Set Connected", "Set Connected {0} to: True, AlreadyConnected: {1}", id, !success);
                    // Called even for an id already present; ConnectSerial returns early when the
                    // port is already open.
                    ConnectSerial();
                }
            }
            else
            {
                lock (lockObject)
                {
                    success = connections.TryRemove(id, out value);
                    Log.Message("Set Connected", "Set Connected {0} to: False, Successfully removed: {1}", id, success);
                    if (connections.Count == 0)
                    {
                        // True means some entry still marks an active connection, so the port is
                        // kept open.
                        if (DisconnectSerial(false))
                        {
                            Log.Message("SetConnected", "DisconnectSerial is false");
                            return;
                        }
                    }
                }
            }
        }

        static long idCount = 0;
        private static readonly object lockObject = new object();

        internal static long GetId()
        {
            lock (lockObject)
            {
                // The increment and the read of idCount both happen under the lock, so each caller
                // gets a distinct id.
                Interlocked.Increment(ref idCount);
                Log.Message("GetId", "Generated new ID: {0}", idCount.ToString());
                return idCount;
            }
        }

        internal static string CommandString(string Command)
        {
            // Every command is terminated with '#', and the reply is read up to the same '#',
            // which is then trimmed off.
            byte[] cmd = System.Text.Encoding.GetEncoding(1252).GetBytes(Command + '#');
            byte[] bytes = SendMessageTerminated(cmd);
            // The reply is decoded with the system default code page while the command uses code
            // page 1252.
            string ans = System.Text.Encoding.Default.GetString(bytes);
            return ans.TrimEnd(new char[] { '#' });
        }

        /// <summary>
        /// Sends without waiting for a reply; the transmit thread still paces it with the same
        /// delay as other commands.
        /// </summary>
        internal static void CommandBlind(string command)
        {
            Log.Message("CommandBlind", "send {0}#", command);
            byte[] cmd = System.Text.Encoding.GetEncoding(1252).GetBytes(command + '#');
            Command(cmd);
        }

        // port name specified in PortName
        internal static string ComPort
        {
            get { return comPort; }
            set
            {
                if (value!=comPort)
                {
                    comPort = value;
                }
            }
        }
        private static string comPort;

        // all available ports or only ones that say they are real ports
        internal static bool ShowAllPorts {
            get {return showAllPorts;}
            set
            {
                if (value != showAllPorts)
                {
                    showAllPorts = value;
                }
            }
        }
        private static bool showAllPorts;

        private static int timeoutMs;

        // shut down the serial driver and all it's threads
        // because .NET serial driver cannot tell which of multiple threads times out on read
        // the .NET serial driver is not thread safe
        // thus, need to encapsulate serial in another driver for threadsafety
        // this driver must support multiple connections, but the .NET driver doesn't know about that
        // thus, look at seeing about multiple connections and it's implications before refactoring
        internal static bool DisconnectSerial(bool force)
        {
            Log.Message("DisconnectSerial", "force {0}", force);
            if (force)
            {
                foreach (var key in connections.Keys)
                {
                    connections[key] = false;
                }
            }
            try
            {
                foreach (var con in connections.Values)
                {
                    if (con)
                    {
                        // Any entry still true keeps the port open and returns without touching
                        // the serial object.
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Issue("DisconnectSerial", "connections error {0}", ex);
                throw;
            }
            try
            {
                // Clearing drops all ids, so clients that were forced off must connect again to be
                // counted.
                connections.Clear();
                isConnected = false;
                serial.Connected = false;
                serial.Dispose();
                // Nulling the field makes the next ConnectSerial build a new Serial instance.
                serial = null;
                Log.Message("DisconnectSerial", "finished");
                return false;
            }
            catch (Exception ex)
            {
                Log.Issue("DisconnectSerial", "serial Disconnect error {0}", ex);
                throw;
            }
        }

        internal static void ConnectSerial()
        {
            // this is really the "CommandConnect" request but for now we'll always make it ready for a command
            if (serial != null && serial.Connected)
            {
                // somehow it's already connected, don't allow weird stuff on next connect
                isConnected = true;
                Log.Message("ConnectSerial", "Already connected");
                return;
            }

            try
            {
                if (serial == null) serial = new Serial();
                serial.PortName = comPort;
                serial.Speed = ASCOM.Utilities.SerialSpeed.ps57600;
                // ReceiveTimeout is in seconds; through the override this also makes the wait on
                // each command 2000 ms.
                serial.ReceiveTimeout = 1;
                serial.Connected = true;
                // actual connected status queried from the serial driver
                isConnected = serial.Connected;
            }
            catch (InvalidValueException e)
            {
                Log.Issue("ConnectSerial", "InvalidValue exception {0}", e);
                // A failed open clears all connections so a retry starts from a closed port.
                DisconnectSerial(true);
                throw;
            }
            catch (NullReferenceException nre)
            {
                Log.Issue("ConnectSerial", "nullreference exception {0}", nre);
                throw;
            }
            catch (Exception e)
            {
                Log.Issue("ConnectSerial", "unexpected serial exception {0}", e);
                DisconnectSerial(true);
                throw;
            }
        }

        // hand a command to the controller and get the response
        private static byte[] SendMessageTerminated(byte[] message)
        {
            byte[] reply;
            // The shared lock serialises commands from all clients and also excludes connect and
            // disconnect during a command.
            lock (lockObject)
            {
                try
                {
                    Log.Message("SendMessageTerminated", "send {0}", ToPrintableString(message));
                    // Calls the instance Command, which queues the request for the transmit thread
                    // and blocks for the reply.
                    reply = serial.Command(message, new byte[] { (byte)'#' });
                    Log.Message("SendMessageTerminated", " received {0}", ToPrintableString(reply));
                    return reply;
                }
                catch (Exception ex)
                {
                    Log.Issue("SendMessageTerminated", " error: {0}", ex.Message);
                    throw;
                }
            }
        }

        private static string ToPrintableString(byte[] buff)
        {
            StringBuilder sb = new StringBuilder();
            foreach (byte bytex in buff)
            {
                if (bytex >= 32 && bytex <= 126) // printable characters are sent as string
                {
                    sb.Append((char)bytex);
                }
                else //some command responses are encoded non-printable
                {
                    // Non-printable bytes are shown as hex in brackets, so byte 13 is logged as
                    // "[0D]".
                    sb.AppendFormat("[{0:X2}]", bytex);
                }
            }
            return sb.ToString();
        }

    }
}
