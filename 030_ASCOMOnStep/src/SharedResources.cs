using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using ASCOM.Utilities;

namespace ASCOM.OnStep
{
  /// <summary>
  /// The links to OnStep controllers that the driver and its setup dialog share, one per port: a serial port name,
  /// or an IP address with an optional ":port" (default 9998) for the controller's network link. Each Connect of a
  /// port counts, and its last Disconnect closes the link. Commands are LX200-style ":...#"; a reply is one character
  /// (FixedBool), text up to '#' (FixedLong, returned without the '#') or nothing (None). The error correction
  /// protocol (ecp) sends ";...XX#" where XX is the byte sum mod 256 in hex of what comes before it; the reply, of any
  /// kind, then comes as value, its XX and '#', and a reply whose XX doesn't fit throws.
  /// </summary>
  public static class SharedResources
  {
    public enum responding { None, FixedBool, FixedLong }

    static readonly object lockObject = new object();
    static readonly Dictionary<string, Link> links = new Dictionary<string, Link>();

    class Link
    {
      public Serial serial;
      public TcpClient tcp;
      public int count;
      public int timeout;
      public string version = "";
      public int major, minor;
      public string patch = "";

      public void Send(string text)
      {
        if (serial != null) { serial.ClearBuffers(); serial.Transmit(text); return; }
        NetworkStream s = tcp.GetStream();
        while (s.DataAvailable) s.ReadByte();
        byte[] b = Encoding.ASCII.GetBytes(text);
        s.Write(b, 0, b.Length);
      }

      public string Receive(bool terminated)
      {
        if (serial != null) return terminated ? serial.ReceiveTerminated("#") : serial.ReceiveCounted(1);
        var reply = new StringBuilder();
        NetworkStream s = tcp.GetStream();
        s.ReadTimeout = timeout * 1000;
        try
        {
          do
          {
            int b = s.ReadByte();
            if (b < 0) throw new NotConnectedException("OnStep closed the connection");
            reply.Append((char)b);
          } while (terminated ? reply[reply.Length - 1] != '#' : reply.Length < 1);
        }
        catch (System.IO.IOException) { throw new TimeoutException("Timed out: no answer from OnStep within " + timeout + " s"); }
        return reply.ToString();
      }

      public void Close()
      {
        if (serial != null) { serial.Connected = false; serial.Dispose(); }
        tcp?.Close();
      }
    }

    static string Checksum(string text) => (text.Sum(c => (int)c) % 256).ToString("X2");

    /// <summary>
    /// Opens the port (or counts one more user of it when it is open already) and reads the firmware version.
    /// False when the port or address can't be opened; a controller that doesn't answer throws.
    /// </summary>
    public static bool Connect(string port, SerialSpeed speed, int timeout, bool dtr)
    {
      lock (lockObject)
      {
        if (string.IsNullOrEmpty(port)) return false;
        if (links.TryGetValue(port, out Link open)) { open.count++; return true; }
        var link = new Link { timeout = timeout };
        Match ip = Regex.Match(port, @"^\s*(\d+\.\d+\.\d+\.\d+)\s*(?::\s*(\d+))?\s*$");
        try
        {
          if (ip.Success)
          {
            link.tcp = new TcpClient();
            link.tcp.Connect(IPAddress.Parse(ip.Groups[1].Value), ip.Groups[2].Success ? int.Parse(ip.Groups[2].Value) : 9998);
          }
          else
          {
            link.serial = new Serial { PortName = port, Speed = speed, DTREnable = dtr, ReceiveTimeout = timeout };
            link.serial.Connected = true;
          }
        }
        catch (Exception)
        {
          link.Close();
          return false;
        }
        try
        {
          link.Send(":GVN#");
          link.version = link.Receive(true).TrimEnd('#');
        }
        catch (Exception)
        {
          link.Close();
          throw;
        }
        Match v = Regex.Match(link.version, @"^(\d+)\.(\d+)(.*)$");
        if (v.Success)
        {
          link.major = int.Parse(v.Groups[1].Value);
          link.minor = int.Parse(v.Groups[2].Value);
          link.patch = v.Groups[3].Value;
        }
        link.count = 1;
        links[port] = link;
        return true;
      }
    }

    /// <summary>Counts one user of the port less; the last one closes it. An unknown port is left alone.</summary>
    public static void Disconnect(string port)
    {
      lock (lockObject)
      {
        if (port == null || !links.TryGetValue(port, out Link link)) return;
        if (--link.count > 0) return;
        links.Remove(port);
        link.Close();
      }
    }

    /// <summary>
    /// Sends a command (raw: as it is; else framed as ":command#") and returns the reply that its mode expects.
    /// </summary>
    public static string SendMessage(string port, string command, bool raw, responding mode, bool ecp)
    {
      lock (lockObject)
      {
        if (port == null || !links.TryGetValue(port, out Link link)) throw new NotConnectedException("OnStep is not connected on " + port);
        if (!raw) command = ":" + command + "#";
        if (ecp)
        {
          string body = ";" + command.Substring(1, command.Length - 2);
          command = body + Checksum(body) + "#";
        }
        link.Send(command);
        if (mode == responding.None) return "";
        if (!ecp) return link.Receive(mode == responding.FixedLong).TrimEnd('#');
        string reply = link.Receive(true);
        string value = reply.Length >= 3 ? reply.Substring(0, reply.Length - 3) : "";
        if (reply.Length < 3 || Checksum(value) != reply.Substring(reply.Length - 3, 2))
          throw new DriverException("OnStep reply to " + command + " failed its check: " + reply);
        return value;
      }
    }

    /// <summary>The firmware version as major * 100 + minor: 4.16 gives 416, 10.22 gives 1022; 0 when not connected.</summary>
    public static int Version(string port) => VersionMajor(port) * 100 + VersionMinor(port);

    public static int VersionMajor(string port)
    {
      lock (lockObject) return port != null && links.TryGetValue(port, out Link link) ? link.major : 0;
    }

    public static int VersionMinor(string port)
    {
      lock (lockObject) return port != null && links.TryGetValue(port, out Link link) ? link.minor : 0;
    }

    /// <summary>What follows major.minor, such as the "c" of 10.22c.</summary>
    public static string VersionPatch(string port)
    {
      lock (lockObject) return port != null && links.TryGetValue(port, out Link link) ? link.patch : "";
    }
  }
}
