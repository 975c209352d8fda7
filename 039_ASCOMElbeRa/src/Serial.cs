/*
 * Shares one serial connection to the mount among any number of driver instances and sends mount
 * commands over it. Each instance takes an id from GetId and registers it through SetConnected;
 * the first registration opens the port at 9600 baud, probes the attached device to pick a
 * protocol and reads mount data, and the port is closed when the last id is removed or when any
 * connect step fails. Commands enter through ScopeCommand, which picks a reply rule from the
 * detected protocol and the command byte, then pass under a shared lock to the instance Command
 * method. That method queues a Transaction for a background worker thread that does the writes and
 * reads on the port. It then blocks until the worker signals a reply or an error, or until a wait
 * one second longer than the port timeout runs out. The port name and show-all-ports flag live in
 * the ASCOM profile and are written back by a timer about one second after a change.
 */
using ASCOM.Utilities;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Only one instance is used, held in the static serial field; the static members route all
    /// traffic through it, and the hidden Connected, Dispose and timeout members below are reached
    /// only through references typed as this class.
    /// </summary>
    internal class Serial : ASCOM.Utilities.Serial
    {
        /// <summary>
        /// One request handed from a calling thread to the worker: the bytes to send, how to read
        /// the answer (Count above zero wins, else a non-empty Terminator, else nothing is read),
        /// and the Reply or Exception the worker leaves for the caller before it sets Event.
        /// </summary>
        private class Transaction
        {
            private byte[] command;
            private byte[] reply;
            private byte[] terminator;
            private int count;
            private ManualResetEvent manualResetEvent;
            private Exception exception;

            internal Transaction(byte[] command, int count, byte[] terminator)
            {
                this.Command = command;
                this.Terminator = terminator;
                this.Count = count;
                // The event starts unsignalled; only the worker's finally block sets it, which
                // releases the caller waiting in Command.
                this.Event = new ManualResetEvent(false);
                this.Exception = null;
            }

            internal byte[] Command
            {
                get
                {
                    return this.command;
                }

                private set
                {
                    this.command = value;
                }
            }

            internal byte[] Reply
            {
                get
                {
                    return this.reply;
                }

                set
                {
                    this.reply = value;
                }
            }

            internal byte[] Terminator
            {
                get
                {
                    return this.terminator;
                }

                private set
                {
                    this.terminator = value;
                }
            }

            internal int Count
            {
                get
                {
                    return this.count;
                }

                private set
                {
                    this.count = value;
                }
            }

            internal ManualResetEvent Event
            {
                get
                {
                    return this.manualResetEvent;
                }

                private set
                {
                    this.manualResetEvent = value;
                }
            }

            internal Exception Exception
            {
                get
                {
                    return this.exception;
                }

                set
                {
                    this.exception = value;
                }
            }
        }

        /// <summary>
        /// Set by ConnectSerial after the port opens and cleared by DisconnectSerial.
        /// </summary>
        private static bool isConnected;
        private static string comPort;
        private static bool showAllPorts;
        private static System.Threading.Timer timer;
        private static Serial serial;
        /// <summary>
        /// Maps ids from GetId to true while that instance holds the port open; a forced disconnect
        /// sets every value to false, and DisconnectSerial(false) refuses to close the port while
        /// any true value remains.
        /// </summary>
        internal readonly static ConcurrentDictionary<long, bool> connections;
        private static long idCount;
        /// <summary>
        /// Serializes connect and disconnect bookkeeping and each send; Monitor locks are
        /// re-entrant, so a thread already holding it can send commands while connecting.
        /// </summary>
        private static readonly object lockObject;
        /// <summary>
        /// How long a caller waits for the worker, kept one second above the port's own receive
        /// timeout so the port timeout can fire and be reported first.
        /// </summary>
        private static int timeoutMs;
        /// <summary>
        /// Replaced with a new queue on every open; the worker thread keeps a reference to the
        /// queue it was started with.
        /// </summary>
        private static BlockingCollection<Transaction> transmitQueue;
        private static Thread txTask;

        static Serial()
        {
            // Created with no due time, so the timer stays idle until weakUpdate arms it.
            timer = new System.Threading.Timer(updateTask);
            serial = new Serial();
            connections = new ConcurrentDictionary<long, bool>();
            idCount = 0;
            lockObject = new object();
            using (Utilities.Profile profile = new Utilities.Profile())
            {
                profile.DeviceType = "Telescope";
                // Loads the saved port name and flag once, when the type is first used.
                ReadProfile(profile);
            }
        }

        internal static bool IsConnected
        {
            get
            {
                return isConnected;
            }
        }

        /// <summary>
        /// Registers or removes one driver instance; connecting is reference counted, so only the
        /// first open does real work and only the last removal closes the port.
        /// </summary>
        internal static void SetConnected(long id, bool value)
        {
            if (value)
            {
                lock (lockObject)
                {
                    // TryAdd returns true when the id is new, so the logged AlreadyConnected value
                    // is its negation. ConnectSerial is called on every registration and returns
                    // at once if the port is already open.
                    bool wasAlreadyConnected = connections.TryAdd(id, true);

                    Log.Message("Set Connected", "Set Connected {0} to: True, AlreadyConnected: {1}", id, !wasAlreadyConnected);
                    ConnectSerial();
                }

                // If we are now connected to something that appears to be a SynScan handset, show the start message on the handset
                if(ElbeRaMount.CheckHcVersion(ElbeRaMount.HcVersion))
                {
                    HandControl.ShowHCStart();
                }
            }
            else
            {
                lock (lockObject)
                {
                    // value is reused to hold whether the id was present; removing an unknown id
                    // logs False and still runs the empty-dictionary check.
                    value = connections.TryRemove(id, out bool _);
                    Log.Message("Set Connected", "Set Connected {0} to: False, Successfully removed: {1}", id, value);
                    // Only the removal that empties the dictionary hides the handset display and
                    // closes the port.
                    if (connections.Count == 0)
                    {
                        HandControl.HideHc();
                        // DisconnectSerial returns true only when some entry is still marked true;
                        // then the port stays open and the protocol is left unchanged.
                        if (DisconnectSerial(false))
                        {
                            Log.Message("SetConnected", "DisconnectSerial is false");
                            return;
                        }
                        try
                        {
                            // With the protocol unknown, ScopeCommand throws
                            // MethodNotImplementedException until IdentifySynScan sets a protocol
                            // on the next connect.
                            ElbeRaMount.scopeProtocol = ScopeProtocol.unknown;
                        }
                        catch (Exception ex)
                        {
                            Log.Issue("SetConnected", "set parameters error {0}", ex);
                            throw;
                        }
                    }
                }
            }
        }

        #region CommandII

        internal static string CommandString(string Command)
        {
            Log.Message("CommandString", "send {0}", Command);

            // The text is encoded with code page 1252, so each character up to 255 maps to one
            // byte.
            byte[] cmd = Encoding.GetEncoding(1252).GetBytes(Command);
            byte[] result = ScopeCommand(cmd);

            // A null reply, which ScopeCommand returns under protocol 2 while slewing, is passed
            // back as null instead of an empty string.
            string reply = result == null ? null : Encoding.Default.GetString(result);

            Log.Message("CommandString", " reply {0}", reply);

            return reply;
        }

        /// <summary>
        /// Probes every available COM port in turn with the shared instance: open at 9600 baud, run
        /// the identify exchange, close, and collect each port that answered with its version.
        /// </summary>
        internal static Dictionary<string, HcVersion> SynScanPorts(bool showAllPorts)
        {
            if (serial == null)
            {
                serial = new Serial();
            }
            serial.Speed = SerialSpeed.ps9600;
            // Saved so the probe's short timeout can be put back on each port in the finally
            // block.
            int originalTimeout = serial.ReceiveTimeoutMs;

            string[] portIds = serial.AvailableCOMPorts;
            List<string> validPorts = new List<string>();

            Dictionary<string, HcVersion> portVersion = new Dictionary<string, HcVersion>();

            foreach (var port in portIds)
            {
                try
                {
                    serial.PortName = port;
                    // The hidden setter also sets the caller wait to 1500 ms.
                    serial.ReceiveTimeoutMs = 500;

                    // Opening starts a worker thread for this port; the finally block closes the
                    // port, and that ends the worker.
                    serial.Connected = true;

                    // IdentifySynScan also sets ElbeRaMount.scopeProtocol, so after the scan it
                    // reflects the last port probed. PortName is also left at that port;
                    // ConnectSerial sets it again from comPort.
                    HcVersion result = IdentifySynScan();

                    if (result != null)
                    {
                        validPorts.Add(port);
                        portVersion.Add(port, result);
                    }
                }
                catch (Exception ex)
                {
                    // A port that fails to open or answer is logged and skipped, so one bad port
                    // does not end the scan.
                    Log.Message("SynScanPorts", "error connecting to port {0}: {1}", port, ex);
                }
                finally
                {
                    serial.Connected = false;
                    serial.ReceiveTimeoutMs = originalTimeout;
                }
            }

            return portVersion;
        }

        #region ScopeCommandCases

        /// <summary>
        /// Builds the command bytes from the command code followed by each argument in order, e.g.
        /// a command with 'A', a two-byte array {1,2} and the string "B" gives [cmd, 0x41, 0x01,
        /// 0x02, 0x42].
        /// </summary>
        internal static byte[] ScopeCommand(SynScanCommand cmd, params object[] args)
        {
            List<byte> result = new List<byte>();
            result.Add((byte)cmd);

            foreach (var arg in args)
            {
                // Convert.ToByte throws OverflowException for a char above 255.
                if (arg is byte || arg is SynScanCommand) result.Add((byte)arg);
                else if (arg is char) result.Add(Convert.ToByte((char)arg));
                else if (arg is byte[]) result.AddRange(((byte[])arg).ToArray());
                else if (arg is string)
                {
                    result.AddRange(Encoding.GetEncoding(1252).GetBytes(arg as string));
                }
                else
                {
                    // Any other argument type, including numbers wider than a byte, is rejected
                    // before anything is sent.
                    throw new DriverException(string.Format("Unrecognised type {0} in ScopeCommand", arg));
                }
            }

            return ScopeCommand(result.ToArray());
        }

        #endregion

        #endregion

        #region ISerial + profile store

        private static void ReadProfile(Utilities.Profile profile)
        {
            // Both values are read under the driver's id in the Telescope profile; ShowAllPorts
            // falls back to false when absent.
            comPort = profile.GetValue(ElbeRaMount.driverID, "ComPort");
            showAllPorts = profile.GetValue(ElbeRaMount.driverID, "ShowAllPorts", false);
        }

        private static void SaveProfile(Utilities.Profile profile)
        {
            profile.WriteValue(ElbeRaMount.driverID, "ComPort", comPort);
            profile.WriteValue(ElbeRaMount.driverID, "ShowAllPorts", showAllPorts);
        }

        internal static string ComPort
        {
            get
            {
                return comPort;
            }
            set
            {
                // Only a real change schedules a profile write.
                if (value != comPort)
                {
                    comPort = value;
                    weakUpdate();
                }
            }
        }

        internal static bool ShowAllPorts
        {
            get
            {
                return showAllPorts;
            }
            set
            {
                if (value != showAllPorts)
                {
                    showAllPorts = value;
                    weakUpdate();
                }
            }
        }

        /// <summary>
        /// Arms the timer as a one-shot 1000 ms from now; each further change within that second
        /// pushes it back, so a burst of changes causes a single write.
        /// </summary>
        private static void weakUpdate()
        {
            timer.Change(1000, Timeout.Infinite);
        }

        /// <summary>
        /// Runs on a thread-pool thread when the timer fires and writes both values, whichever one
        /// changed.
        /// </summary>
        private static void updateTask(object state)
        {
            using (Utilities.Profile profile = new Utilities.Profile())
            {
                profile.DeviceType = "Telescope";
                SaveProfile(profile);
            }
            Log.Message("updateSerial", "done");
        }

        #endregion

        # region Multiple device handling

        /// <summary>
        /// Returns a new id for each caller, starting at 1; the lock also keeps the logged value
        /// equal to the returned one.
        /// </summary>
        internal static long GetId()
        {
            lock(lockObject)
            {
                Interlocked.Increment(ref idCount);
                Log.Message("GetId", $"Generated new ID: {idCount.ToString()}");
                return idCount;
            }
        }

        /// <summary>
        /// Returns true when it refuses to close because a connection is still marked true, false
        /// after the port is closed. With force, every entry is marked false first, so the close
        /// always goes ahead.
        /// </summary>
        internal static bool DisconnectSerial(bool force)
        {
            Log.Message("DisconnectSerial", "force {0}", force);

            if (force)
            {
                foreach (var id in connections.Keys)
                {
                    connections[id] = false;
                }
            }
            else
            {
                try
                {
                    foreach (var item in connections.Values)
                    {
                        if (item == true)
                        {
                            // Another device is connected, abort disconnect
                            return true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.Issue("DisconnectSerial", "connections error {0}", ex);
                    throw;
                }

            }

            // No other instance is connected - disconnect serial port
            try
            {
                // Clearing the dictionary drops every registered id, so after a forced close each
                // instance must call SetConnected again.
                connections.Clear();
                isConnected = false;
                if (serial != null)
                {
                    serial.Connected = false;
                    // Closing first completes the queue; Dispose then waits up to timeoutMs for
                    // the worker to finish before releasing the port. serial is left null, and
                    // ConnectSerial creates a new instance next time.
                    serial.Dispose();
                }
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
            // A second registration finds the port open and only refreshes isConnected.
            if (serial != null && serial.Connected)
            {
                isConnected = true;
                Log.Message("ConnectSerial", "Already connected");
                return;
            }

            try
            {
                if (serial == null) serial = new Serial();
                serial.PortName = comPort;
                serial.Speed = SerialSpeed.ps9600;
                // Seconds, not milliseconds: 1 s also sets the caller wait to 2000 ms for the
                // identify step.
                serial.ReceiveTimeout = 1;

                serial.Connected = true;
                isConnected = serial.Connected;
            }
            catch (InvalidValueException ex)
            {
                Log.Issue("ConnectSerial", "InvalidValue exception {0}", ex);
                DisconnectSerial(true);
                throw;
            }
            catch (NullReferenceException ex)
            {
                // This path rethrows without the forced disconnect the other failures do.
                Log.Issue("ConnectSerial", "nullreference exception {0}", ex);
                throw;
            }
            catch (Exception ex)
            {
                Log.Issue("ConnectSerial", "unexpected serial exception {0}", ex);
                DisconnectSerial(true);
                throw;
            }

            // A port that opens but gives no recognised answer is closed again and reported as a
            // DriverException.
            if (IdentifySynScan() == null)
            {
                Log.Issue("ConnectSerial", "Connect to {0} failed, no ElbeRa scope detected", comPort);
                DisconnectSerial(true);
                throw new DriverException(string.Format("Connect to {0} failed, no ElbeRa scope detected", comPort));
            }

            try
            {
                // Raised to 5 s, so each call waits up to 6000 ms while mount data is read.
                serial.ReceiveTimeout = 5;
                ElbeRaMount.UpdateMountData();
            }
            catch (Exception ex)
            {
                Log.Issue("ConnectSerial", "ElbeRa scope identified but error when reading parameters : {0}", ex);
                // Any failure while reading mount data also closes the port, so a half-set-up
                // connection is never left open.
                DisconnectSerial(true);
                throw;
            }
        }

        #endregion End

        #region Serial

        /// <summary>
        /// Sends under the shared lock and returns everything up to the '#' (0x23) terminator.
        /// </summary>
        private static byte[] SendMessageTerminated(byte[] message)
        {
            byte[] reply;

            lock (lockObject)
            {
                try
                {
                    Log.Message("SendMessageTerminated", "send {0}", ToPrintableString(message));
                    reply = serial.Command(message, new byte[] { 0x23 });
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

        /// <summary>
        /// Reads a fixed number of bytes through the queue, then keeps reading single bytes
        /// directly from the port until the last byte is '#'. E.g. an expected count of 2 that
        /// arrives as "x#" needs no extra reads, but "xy" is followed by reads until a '#' arrives.
        /// </summary>
        private static byte[] SendMessageCounted(byte[] message, int replycounts)
        {
            List<byte> result;

            lock (lockObject)
            {
                try
                {
                    Log.Message("SendMessageCounted", "send {0}, expect {1}", ToPrintableString(message), replycounts);
                    result = new List<byte>(serial.Command(message, replycounts));
                    // These extra reads go straight to the port, outside the worker, while the
                    // lock keeps other senders out.
                    while (result.Last() != 0x23)
                    {
                        result.Add(serial.ReceiveByte());
                    }
                    Log.Message("SendMessageCounted", " received {0}", ToPrintableString(result.ToArray()));
                    return result.ToArray();
                }
                catch (Exception ex)
                {
                    Log.Issue("SendMessageCounted", " error: {0}", ex.Message);
                    throw;
                }
            }
        }

        /// <summary>
        /// Protocol 2 exchange: a '?' (63) is sent first, and the real command goes out only if the
        /// answer starts with '#' (35). Otherwise that first answer is returned as it is.
        /// </summary>
        private static byte[] SendMessageV2(byte[] message)
        {
            byte[] reply;
            int timeout;

            lock (lockObject)
            {
                try
                {
                    Log.Message("SendMessageV2", "send {0}", ToPrintableString(message));
                    reply = new byte[0];
                    reply = serial.Command(new byte[] { 63 }, new byte[] { 35 });
                    if (reply[0] == 35)
                    {
                        if (message.Length == 1)
                        {
                            // A one-byte command gets a fixed four-byte reply.
                            reply = serial.Command(message, 4);
                        }
                        else
                        {
                            timeout = serial.ReceiveTimeout;
                            // Longer commands may take long to answer, so the port timeout is
                            // raised to 120 s (caller wait 121000 ms) for a reply ending in '@'
                            // (64), then set back.
                            serial.ReceiveTimeout = 120;
                            reply = serial.Command(message, new byte[] { 64 });
                            serial.ReceiveTimeout = timeout;
                        }
                    }
                    Log.Message("SendMessageV2", " receive {0}", ToPrintableString(reply));
                    return reply.ToArray();
                }
                catch (Exception ex)
                {
                    Log.Issue("SendMessageV2", " error: {0}", ex.Message);
                    throw;
                }
            }
        }

        /// <summary>
        /// Renders bytes for the log: printable ASCII 32 to 126 as characters, anything else as
        /// bracketed hex, e.g. { 0x65, 0x23, 0x0D } gives "e#[0D]".
        /// </summary>
        private static string ToPrintableString(byte[] buff)
        {
            StringBuilder strBuilder = new StringBuilder();

            foreach (var b in buff)
            {
                if (b >= 32 && b <= 126)
                {
                    strBuilder.Append((char)b);
                }
                else
                {
                    strBuilder.AppendFormat("[{0:X2}]", b);
                }
            }

            return strBuilder.ToString();
        }

        /// <summary>
        /// Lays out [cmd][arg1][sep][arg2], e.g. arg1 {1,2} and arg2 {3} give a five-byte command
        /// cmd,1,2,sep,3.
        /// </summary>
        private static byte[] ScopeCommand(SynScanCommand cmd, byte[] arg1, SynScanCommand sep, byte[] arg2)
        {
            byte[] command = new byte[arg1.Length + arg2.Length + 2];
            command[0] = (byte)cmd;
            arg1.CopyTo(command, 1);
            command[arg1.Length+1] = (byte)sep;
            arg2.CopyTo(command, arg1.Length + 2);

            return ScopeCommand(command);
        }


        /// <summary>
        /// Chooses how to read the reply from the protocol set by IdentifySynScan and, for versions
        /// 3 and 4, from the first command byte. Errors are logged and rethrown to the caller.
        /// </summary>
        internal static byte[] ScopeCommand(byte[] command)
        {
            try
            {
                switch (ElbeRaMount.scopeProtocol)
                {
                    case ScopeProtocol.Version2:
                        // Under protocol 2, commands are sent only when the mount is not slewing.
                        if (ElbeRaMount.slewState != SlewState.slewing)
                        {
                            return SendMessageV2(command);
                        }
                        else
                        {
                            return null;  // kick minor loop to wait
                        }
                    case ScopeProtocol.Version3:
                    case ScopeProtocol.Version4:
                        // An empty command throws IndexOutOfRangeException here, which is logged
                        // and rethrown.
                        switch ((SynScanCommand)command[0])
                        {
                            case SynScanCommand.echoCmd:
                                return SendMessageCounted(command, 2);
                            case SynScanCommand.auxCmd:
                                // The reply length comes from the byte at index 7 plus one, e.g. 3
                                // there expects 4 bytes before the scan for '#'.
                                int replyLength = command[7] + 1;
                                return SendMessageCounted(command, replyLength);
                            case SynScanCommand.getTime:
                            case SynScanCommand.getLocation:
                                return SendMessageCounted(command, 9);
                            default:
                                // Every other command code is read up to a '#' terminator.
                                return SendMessageTerminated(command);
                        }
                    default:
                        // Reached while the protocol is unknown, i.e. before identification or
                        // after the last disconnect.
                        throw new MethodNotImplementedException("ScopeCommandBinary()");
                }
            }
            catch (Exception ex)
            {
                Log.Issue("ScopeCommand", " error: {0}", ex.Message);
                throw;
            }
        }

        private static void CommandBlind(string command)
        {
            switch (ElbeRaMount.scopeProtocol)
            {
                case ScopeProtocol.Version3:
                case ScopeProtocol.Version4:
                    byte[] buff = new byte[command.Length];
                    for (int i = 0; i < command.Length; i++)
                    {
                        buff[i] = (byte)command[i];
                    }
                    break;
                default:
                    throw new MethodNotImplementedException("CommandBlind");
            }
        }

        #endregion

        #region Identify


        /// <summary>
        /// Talks to the port directly, not through the worker queue, and tries twice. A first reply
        /// byte that is a hex digit selects protocol 3 and then reads a version; a '#' selects
        /// protocol 2. Any other byte, a timeout or an error leads to the next try, and after both
        /// fail the protocol is set to unknown and null is returned.
        /// </summary>
        private static HcVersion IdentifySynScan()
        {
            for (int retry = 0; retry < 2; retry++)
            {
                try
                {
                    serial.ClearBuffers();
                    serial.TransmitBinary(new byte[] { 63 }); // Cancel any previous command

                    // The 50 ms pause keeps the two transmissions apart before the buffers are
                    // read.
                    Thread.Sleep(50);

                    // Send Identify command
                    serial.TransmitBinary(new byte[] { 69 });
                    try
                    {
                        // Now see what we get back
                        byte reply = serial.ReceiveByte();
                        // '0' to '9' or 'A' to 'F'.
                        if ((reply >= 0x30 && reply <= 0x39) || (reply >= 0x41 && reply <= 0x46))
                        {
                            // v3+ identified
                            // next reply is elbera to discard
                            string _ = serial.ReceiveTerminated("#");

                            // Every hex-digit answer selects Version3; nothing here sets Version4.
                            ElbeRaMount.scopeProtocol = ScopeProtocol.Version3;

                            // Now send a basic challenge, motion board version request
                            serial.ClearBuffers();
                            serial.Transmit("V");

                            HcVersion hcVersion = new HcVersion();

                            // Read out all the bytes received between now and the first "#" received
                            string versionResponse = serial.ReceiveTerminated("#");

                            // Process the reponse depending on how long it is
                            switch (versionResponse.Length)
                            {
                                // A three-character response gives a version from its first two
                                // characters with 0 as the third part; four characters give all
                                // three.
                                case 3:
                                    hcVersion = new HcVersion(versionResponse[0], versionResponse[1], 0);
                                    break;
                                case 4:
                                    hcVersion = new HcVersion(versionResponse[0], versionResponse[1], versionResponse[2]);
                                    break;
                                case 6:
                                case 7:
                                    hcVersion = new HcVersion(versionResponse);
                                    break;
                                // Other lengths keep the default-constructed HcVersion, which is
                                // still non-null, so the port still counts as found.
                                default:
                                    break;
                            }
                            Log.Message("IdentifySynScan", "Port {0} - found  HC Version {1}", serial.PortName, hcVersion);
                            return hcVersion;
                        }
                        if (reply == 0x23)
                        {
                            // v2
                            _ = serial.ReceiveCounted(4);

                            // The four bytes after the '#' are read and discarded before the fixed
                            // version 2.0.0 is returned.
                            ElbeRaMount.scopeProtocol = ScopeProtocol.Version2;
                            Log.Message("IdentifySynScan", "Port {0} - found Version 2", serial.PortName);
                            return new HcVersion(2, 0, 0);
                        }
                    }
                    catch (COMException)
                    {
                    }
                }
                catch
                {
                }
            }

            // Reached only after both tries fail.
            ElbeRaMount.scopeProtocol = ScopeProtocol.unknown;
            Log.Message("IdentifySynScan", "Port {0} - found nothing", serial.PortName);
            return null;
        }

        #endregion

        #region ISerial Methods

        private Serial() : base()
        {
            // Sets the caller wait from the base class's default timeout plus one second.
            timeoutMs = base.ReceiveTimeoutMs + 1000;
        }

        /// <summary>
        /// Opening creates a fresh queue and starts a background worker that services it; closing
        /// completes that queue, which ends the worker's loop, and closes the port. Setting the
        /// current state again does nothing.
        /// </summary>
        private new bool Connected
        {
            get
            {
                return base.Connected;
            }
            set
            {
                if (value == base.Connected) return;
                if (value)
                {
                    LogMessage("Serial.Connect", "Port name {0}, speed {1}, timeout {2}", base.PortName, base.Speed, base.ReceiveTimeoutMs);
                    // The queue exists before the port opens and the worker starts, so Command
                    // never finds a connected port without a queue.
                    transmitQueue = new BlockingCollection<Transaction>();
                    base.Connected = true;
                    txTask = new Thread(TransmitTask);
                    txTask.Name = "TransmitTask";
                    // As a background thread the worker does not keep the process alive.
                    txTask.IsBackground = true;
                    txTask.Start();
                    LogMessage("Serial.Connect", "done");
                }
                else
                {
                    transmitQueue.CompleteAdding();
                    base.Connected = false;
                }
            }
        }

        /// <summary>
        /// Stops the worker before releasing the port: completes its queue, waits up to timeoutMs
        /// for it to exit, then disposes the queue.
        /// </summary>
        private new void Dispose()
        {
            if (transmitQueue != null)
            {
                transmitQueue.CompleteAdding();
                if (txTask != null)
                {
                    txTask.Join(timeoutMs);
                    txTask = null;
                }
                transmitQueue.Dispose();
                transmitQueue = null;
            }
            base.Connected = false;
            base.Dispose();
        }

        private new int ReceiveTimeout
        {
            get
            {
                return base.ReceiveTimeout;
            }
            set
            {
                base.ReceiveTimeout = value;
                // Seconds are converted to a caller wait in milliseconds plus one second, e.g. 5
                // gives 6000.
                timeoutMs = value * 1000 + 1000;
            }
        }


        /// <summary>
        /// Serial protocol timeout in milliseconds
        /// </summary>
        private new int ReceiveTimeoutMs
        {
            get
            {
                return base.ReceiveTimeoutMs;
            }
            // The caller wait follows at one second more, e.g. 500 gives 1500.
            set
            {
                base.ReceiveTimeoutMs = value;
                timeoutMs = value + 1000;
            }
        }


        /// <summary>
        /// binary version of Send
        /// </summary>
        /// <param name="command"></param>
        private static void Command(byte[] command)
        {
            // Count 0 with no terminator: the worker sends the bytes and reads nothing, so no
            // reply is returned.
            serial.Command(command, 0, (byte[])null);
        }        

        /// <summary>
        /// binary command returning termination string
        /// </summary>
        /// <param name="command"></param>
        /// <param name="terminator"></param>
        /// <returns></returns>
        private byte[] Command(byte[] command, byte[] terminator)
        {
            return Command(command, 0, terminator);
        }

        /// <summary>
        /// binary command returning a fixed number of bytes
        /// </summary>
        /// <param name="command"></param>
        /// <param name="count"></param>
        /// <returns></returns>
        private byte[] Command(byte[] command, int count)
        {
            return Command(command, count, null);
        }

        private static string Command(string command, string terminator)
        {
            return serial.Command(command, 0, terminator);
        }

        private static string Command(string command, int count)
        {
            return serial.Command(command, count, null);
        }

        /// <summary>
        /// ASCII command returning a fixed number of bytes or a terminated string
        /// </summary>
        /// <param name="command"></param>
        /// <param name="count"></param>
        /// <param name="terminator"></param>
        /// <returns></returns>
        private string Command(string command, int count, string terminator)
        {
            byte[] bytesCommand = System.Text.Encoding.GetEncoding(1252).GetBytes(command);
            // A null or empty terminator becomes an empty array, which the worker treats as no
            // terminator.
            byte[] bytesTerminator = terminator == null || terminator.Length == 0? new byte[0]: System.Text.Encoding.GetEncoding(1252).GetBytes(terminator);

            byte[] bytesReply = Command(bytesCommand, count, bytesTerminator);

            return System.Text.Encoding.GetEncoding(1252).GetString(bytesReply);
        }

        /// <summary>
        /// Binary command returning termination string or a count
        /// </summary>
        /// <param name="command"></param>
        /// <param name="count"></param>
        /// <param name="terminator"></param>
        /// <returns></returns>
        private byte[] Command(byte[] command, int count, byte[] terminator)
        {
            // Callers block on the worker for the reply. A closed port fails fast here instead of
            // queuing a request nobody will service.
            if (!base.Connected)
            {
                throw new NotConnectedException(string.Format("base.Connected() is false, attempting to send {0}", BitConverter.ToString(command)));
            }

            Transaction transaction = new Transaction(command, count, terminator);
            transmitQueue.Add(transaction);
            // If the worker has not finished within timeoutMs the caller gets a TimeoutException,
            // and a reply the worker still reads later is not returned to anyone.
            if (!transaction.Event.WaitOne(timeoutMs))
            {
                string message = string.Format("WaitOne Timeout on command {0}, count {1}, terminator {2}", BitConverter.ToString(command), count, terminator == null ? string.Empty : BitConverter.ToString(terminator));
                LogMessage("Serial.Command", message);
                throw new TimeoutException(message);
            }

            // An exception the worker caught while sending or reading is rethrown on the calling
            // thread.
            if (transaction.Exception != null) throw transaction.Exception;

            // Null when neither a count nor a terminator was given.
            return transaction.Reply;
        }

        /// <summary>
        /// Worker loop: takes one Transaction at a time, clears stale input, sends the command,
        /// reads the reply by count or terminator, records any exception and always signals the
        /// waiting caller.
        /// </summary>
        private void TransmitTask()
        {
            LogMessage("Serial.TransmitTask", "Start");
            // The queue is captured once, so a reopen that replaces transmitQueue does not
            // redirect this worker.
            BlockingCollection<Transaction> queue = transmitQueue;
            while (!queue.IsAddingCompleted)
            {
                Transaction transaction = null;
                try
                {
                    transaction = queue.Take();
                }
                catch (ObjectDisposedException)
                {
                    // The queue was disposed under the worker, so it stops.
                    break;
                }
                catch (System.InvalidOperationException)
                {
                    // Take throws this once the queue is completed and empty; the loop test then
                    // ends the loop.
                    continue;
                }

                try
                {
                    if (transaction == null || transaction.Command.Length == 0)
                    {
                        // continue still runs the finally block, so the caller is released with a
                        // null Reply.
                        continue;
                    }

                    // Clearing first drops bytes left from earlier exchanges, such as a reply that
                    // arrived after its caller timed out.
                    base.ClearBuffers();

                    base.TransmitBinary(transaction.Command);
                
                    if (transaction.Count > 0)
                    {
                        transaction.Reply = base.ReceiveCountedBinary(transaction.Count);
                    }
                    else
                    {
                        if (transaction.Terminator != null && transaction.Terminator.Length > 0)
                        {
                            transaction.Reply = base.ReceiveTerminatedBinary(transaction.Terminator);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // The error is handed to the caller, not thrown, so one failed exchange does
                    // not stop the worker.
                    LogMessage("Serial.TransmitTask", "exception {0}", ex);
                    transaction.Exception = ex;
                }
                finally
                {
                    transaction.Event.Set();
                }
            }
            LogMessage("Serial.TransmitTask", "End");
            // The worker closes the base port itself when it stops, so the port never stays open
            // without a thread to service it, unless a newer worker already owns the port.
            if (queue == transmitQueue)
            {
                base.Connected = false;
            }
        }

        /// <summary>
        /// Formats the message before handing it to the base class log.
        /// </summary>
        private void LogMessage(string caller, string format, params object[] args)
        {
            base.LogMessage(caller, string.Format(format, args));
        }

        #endregion End

    }
}
