using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading;

namespace ASCOM.TitanTCS
{
    /// <summary>
    /// Packet types on the server pipe. A reply carries the type and sequence number of its request.
    /// </summary>
    public enum msgType
    {
        Auth = 1,            // client -> server: the authentication code; the server echoes it when accepted
        ConnectSERIAL = 2,   // client -> server: the port (COM name or IP address) to open
        ConnectedSERIAL = 3, // server -> client: the port opened, or "" when it could not be opened
        SerialStr = 4,       // a command whose reply is awaited
        CMD_GENERAL = 5      // a command sent without waiting
    }

    /// <summary>
    /// Packet header: type, sequence number and length of the UTF-8 text that follows (12 bytes, little-endian).
    /// </summary>
    public struct PacketHdr
    {
        public const int Size = 12;

        public msgType Type;
        public uint SeqNo;
        public int Length;
    }

    public class PipeEventArgs : EventArgs
    {
        public PacketHdr Hdr;
        public string String;
    }

    /// <summary>
    /// The server's pipe: its name, the code a client authenticates with, and the packet framing.
    /// </summary>
    public static class TitanPipe
    {
        public static string PipeName()
        {
            return "ASCOM.TitanTCS.Server";
        }

        public static string AuthCode()
        {
            return "TitanTCS.ASCOM.Driver";
        }

        public static void Write(Stream stream, msgType type, uint seqNo, string str)
        {
            byte[] body = Encoding.UTF8.GetBytes(str ?? "");
            byte[] packet = new byte[PacketHdr.Size + body.Length];
            BitConverter.GetBytes((int)type).CopyTo(packet, 0);
            BitConverter.GetBytes(seqNo).CopyTo(packet, 4);
            BitConverter.GetBytes(body.Length).CopyTo(packet, 8);
            body.CopyTo(packet, PacketHdr.Size);
            stream.Write(packet, 0, packet.Length);
            stream.Flush();
        }

        /// <summary>Reads one packet; false once the other end has closed.</summary>
        public static bool Read(Stream stream, out PacketHdr hdr, out string str)
        {
            hdr = new PacketHdr();
            str = null;
            byte[] head = new byte[PacketHdr.Size];
            if (!ReadFully(stream, head))
            {
                return false;
            }
            hdr.Type = (msgType)BitConverter.ToInt32(head, 0);
            hdr.SeqNo = BitConverter.ToUInt32(head, 4);
            hdr.Length = BitConverter.ToInt32(head, 8);
            if (hdr.Length < 0 || hdr.Length > 65536)
            {
                return false;
            }
            byte[] body = new byte[hdr.Length];
            if (!ReadFully(stream, body))
            {
                return false;
            }
            str = Encoding.UTF8.GetString(body);
            return true;
        }

        static bool ReadFully(Stream stream, byte[] buffer)
        {
            int got = 0;
            while (got < buffer.Length)
            {
                int n = stream.Read(buffer, got, buffer.Length - got);
                if (n <= 0)
                {
                    return false;
                }
                got += n;
            }
            return true;
        }
    }

    /// <summary>
    /// One pipe connection to the server, read by a thread of its own that hands each packet to the pool.
    /// </summary>
    public class ClientPipe
    {
        readonly ClientPool pool;
        readonly NamedPipeClientStream stream;
        readonly object writeLock = new object();
        volatile bool closed;

        internal ClientPipe(ClientPool pool, NamedPipeClientStream stream)
        {
            this.pool = pool;
            this.stream = stream;
            Thread reader = new Thread(ReadLoop);
            reader.IsBackground = true;
            reader.Start();
        }

        public bool IsConnected
        {
            get { return !closed; }
        }

        public bool WriteString(msgType type, uint seqNo, string str)
        {
            lock (writeLock)
            {
                if (closed)
                {
                    return false;
                }
                try
                {
                    TitanPipe.Write(stream, type, seqNo, str);
                    return true;
                }
                catch (Exception e) when (e is IOException || e is ObjectDisposedException || e is InvalidOperationException)
                {
                    Close();
                    return false;
                }
            }
        }

        public void Close()
        {
            closed = true;
            stream.Dispose();
        }

        void ReadLoop()
        {
            try
            {
                PacketHdr hdr;
                string str;
                while (TitanPipe.Read(stream, out hdr, out str))
                {
                    pool.OnPacket(this, hdr, str);
                }
            }
            catch (Exception e) when (e is IOException || e is ObjectDisposedException || e is InvalidOperationException)
            {
            }
            closed = true;
            stream.Dispose();
            pool.OnClosed(this);
        }
    }

    /// <summary>
    /// The client side of the server pipe: connects and authenticates, sends numbered packets, and keeps
    /// the replies to the numbers registered with AddWait until they are popped (or grow stale).
    /// </summary>
    public class ClientPool
    {
        const int ConnectTimeout = 2000;   // ms to wait for the server's pipe
        const int KeepSeconds = 30;        // a reply nobody pops is dropped after this

        class Entry
        {
            public string Command;
            public string Reply;
            public DateTime Time;
        }

        readonly FileLogger fl;
        readonly string server;
        readonly string pipeName;
        readonly string auth;
        readonly Dictionary<uint, Entry> waits = new Dictionary<uint, Entry>();
        ClientPipe pipe;

        public event EventHandler<PipeEventArgs> DataReceived;
        public event EventHandler PipeClosed;
        public event EventHandler Authenticated;

        public ClientPool(FileLogger fl, string server, string pipeName, string auth)
        {
            this.fl = fl;
            this.server = server;
            this.pipeName = pipeName;
            this.auth = auth;
        }

        public bool _IsConnected
        {
            get
            {
                ClientPipe p = pipe;
                return p != null && p.IsConnected;
            }
        }

        /// <summary>Opens the pipe and sends the authentication code; throws when no server answers.</summary>
        public void Connect()
        {
            Close();
            NamedPipeClientStream stream = new NamedPipeClientStream(server, pipeName, PipeDirection.InOut);
            stream.Connect(ConnectTimeout);
            lock (waits)
            {
                waits.Clear();
            }
            ClientPipe p = new ClientPipe(this, stream);
            pipe = p;
            fl.WriteLine(LogType.Transaction, "ClientPool::Connect({0}, {1}) => connected", server, pipeName);
            if (!p.WriteString(msgType.Auth, 0, auth))
            {
                throw new IOException("The server pipe closed before authentication");
            }
        }

        public void Close()
        {
            ClientPipe p = pipe;
            pipe = null;
            if (p != null)
            {
                fl.WriteLine(LogType.Transaction, "ClientPool::Close()");
                p.Close();
            }
        }

        public bool WriteString(msgType type, uint seqNo, string str)
        {
            ClientPipe p = pipe;
            return p != null && p.WriteString(type, seqNo, str);
        }

        public void AddWait(uint seqNo, string str)
        {
            lock (waits)
            {
                DateTime now = DateTime.Now;
                List<uint> stale = new List<uint>();
                foreach (KeyValuePair<uint, Entry> kv in waits)
                {
                    if ((now - kv.Value.Time).TotalSeconds > KeepSeconds)
                    {
                        stale.Add(kv.Key);
                    }
                }
                foreach (uint n in stale)
                {
                    waits.Remove(n);
                }

                // The reply may have come in before its number was registered.
                Entry e;
                if (!waits.TryGetValue(seqNo, out e))
                {
                    e = new Entry();
                    waits[seqNo] = e;
                }
                e.Command = str;
                e.Time = now;
            }
        }

        public bool HasResponse(uint seqNo)
        {
            lock (waits)
            {
                Entry e;
                return waits.TryGetValue(seqNo, out e) && e.Reply != null;
            }
        }

        public string PopResponse(uint seqNo)
        {
            lock (waits)
            {
                Entry e;
                if (!waits.TryGetValue(seqNo, out e) || e.Reply == null)
                {
                    return "";
                }
                waits.Remove(seqNo);
                return e.Reply;
            }
        }

        internal void OnPacket(ClientPipe sender, PacketHdr hdr, string str)
        {
            if (sender != pipe)
            {
                return;
            }

            if (hdr.Type == msgType.Auth)
            {
                if (str == auth)
                {
                    Authenticated?.Invoke(sender, EventArgs.Empty);
                }
                return;
            }

            if (hdr.SeqNo != 0)
            {
                lock (waits)
                {
                    Entry e;
                    if (!waits.TryGetValue(hdr.SeqNo, out e))
                    {
                        e = new Entry();
                        waits[hdr.SeqNo] = e;
                    }
                    e.Reply = str;
                    e.Time = DateTime.Now;
                }
            }
            DataReceived?.Invoke(sender, new PipeEventArgs { Hdr = hdr, String = str });
        }

        internal void OnClosed(ClientPipe sender)
        {
            // A pipe closed on purpose (Close, or a new Connect) is no longer the pool's: no event for it.
            if (sender != pipe)
            {
                return;
            }
            pipe = null;
            fl.WriteLine(LogType.Transaction, "ClientPool::OnClosed() => the server closed the pipe");
            PipeClosed?.Invoke(this, EventArgs.Empty);
        }
    }
}
