// Stand-in for the TitanTCS server program, ASCOM.TitanTCS.Server.exe (another program: the host that owns the
// mount's serial or Wi-Fi link; not the real server): a console program that the 055 Telescope driver reaches
// over its named pipe. It takes a client's authentication code, opens a stand-in mount (Mount.cs) for the port
// that the client asks for (any serial port name, or a loopback address: it dials no network, so another
// address is refused), answers each command packet with the mount's replies and publishes the mount's state in
// the shared memory of that port every 100 ms.
//   mono bin/ASCOM.TitanTCS.Server.exe ascom <log type> <console True|False>    (True: prints every command)
// The driver starts no second server while a process named ASCOM.TitanTCS.Server runs. Under Mono a process is
// named after its runtime binary, so the stand-in starts again in place (same process id) under a copy of the
// runtime with that name, in the temp folder.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using ASCOM.TitanTCS;

namespace TitanTCSServer
{
    static class Program
    {
        const string ServerName = "ASCOM.TitanTCS.Server";
        static readonly Dictionary<string, Mount> mounts = new Dictionary<string, Mount>(StringComparer.OrdinalIgnoreCase);
        static bool verbose;

        [DllImport("libc", SetLastError = true)]
        static extern int execv(string path, string[] argv);

        [DllImport("libc")]
        static extern int rename(string from, string to);

        static int Main(string[] args)
        {
            RunUnderServerName(args);
            verbose = args.Length > 2 && args[2].Equals("True", StringComparison.OrdinalIgnoreCase);
            Log("TitanTCS server stand-in: pipe " + TitanPipe.PipeName() + ", process " + Process.GetCurrentProcess().Id);

            Thread publisher = new Thread(Publish) { IsBackground = true };
            publisher.Start();
            while (true)
            {
                NamedPipeServerStream pipe = new NamedPipeServerStream(TitanPipe.PipeName(), PipeDirection.InOut,
                    NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte);
                pipe.WaitForConnection();
                new Thread(() => Serve(pipe)) { IsBackground = true }.Start();
            }
        }

        static void RunUnderServerName(string[] args)
        {
            string runtime = Process.GetCurrentProcess().MainModule.FileName;
            if (Type.GetType("Mono.Runtime") == null || Path.GetFileName(runtime) == ServerName)
            {
                return;
            }
            string dir = Path.Combine(Path.GetTempPath(), "TitanTCSServer");
            string copy = Path.Combine(dir, ServerName);
            if (!File.Exists(copy) || File.GetLastWriteTimeUtc(copy) < File.GetLastWriteTimeUtc(runtime))
            {
                Directory.CreateDirectory(dir);
                string part = copy + "." + Process.GetCurrentProcess().Id;
                File.Copy(runtime, part, true);
                rename(part, copy);
            }
            string[] argv = new string[args.Length + 3];
            argv[0] = copy;
            argv[1] = Assembly.GetEntryAssembly().Location;
            args.CopyTo(argv, 2);
            execv(copy, argv);
            Console.Error.WriteLine("Could not start as " + ServerName + " (error " + Marshal.GetLastWin32Error() + "); running on");
        }

        internal static void Log(string text)
        {
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + text);
        }

        internal static void Trace(string text)
        {
            if (verbose) Log(text);
        }

        static void Serve(NamedPipeServerStream pipe)
        {
            Mount mount = null;
            try
            {
                PacketHdr hdr;
                string str;
                if (!TitanPipe.Read(pipe, out hdr, out str) || hdr.Type != msgType.Auth || str != TitanPipe.AuthCode())
                {
                    Log("client refused: no authentication code");
                    return;
                }
                TitanPipe.Write(pipe, msgType.Auth, 0, str);
                Log("client authenticated");

                while (TitanPipe.Read(pipe, out hdr, out str))
                {
                    switch (hdr.Type)
                    {
                        case msgType.ConnectSERIAL:
                            mount = Open(str);
                            TitanPipe.Write(pipe, msgType.ConnectedSERIAL, hdr.SeqNo, mount == null ? "" : str);
                            break;
                        case msgType.SerialStr:
                        case msgType.CMD_GENERAL:
                            string reply = mount == null ? "" : mount.Execute(str);
                            Trace(hdr.Type + " " + hdr.SeqNo + " " + str + " => " + reply);
                            TitanPipe.Write(pipe, hdr.Type, hdr.SeqNo, reply);
                            mount?.Publish();
                            break;
                    }
                }
                Log("client left");
            }
            catch (IOException)
            {
                Log("client lost");
            }
            finally
            {
                pipe.Dispose();
            }
        }

        static Mount Open(string port)
        {
            IPAddress address;
            if (IPAddress.TryParse(port, out address) && !IPAddress.IsLoopback(address))
            {
                Log("no mount at " + port + ": the stand-in dials no network address but this machine's");
                return null;
            }
            if (string.IsNullOrWhiteSpace(port))
            {
                Log("no port named");
                return null;
            }
            lock (mounts)
            {
                Mount mount;
                if (!mounts.TryGetValue(port, out mount))
                {
                    mount = new Mount(port);
                    mounts[port] = mount;
                }
                mount.Publish();
                Log("mount open on " + port);
                return mount;
            }
        }

        static void Publish()
        {
            while (true)
            {
                lock (mounts)
                {
                    foreach (Mount mount in mounts.Values)
                    {
                        mount.Publish();
                    }
                }
                Thread.Sleep(100);
            }
        }
    }
}
