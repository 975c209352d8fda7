using System;
using System.IO.Ports;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace ASCOM.LocalServer
{
	/// <summary>
	/// The link to the dome controller that the driver's helpers use: a serial port, or UDP to the
	/// controller's address. Commands go out as "!group command#"; the controller answers each with
	/// "!command:value#" and, during a firmware update, sends its own requests in the same framing.
	/// </summary>
	public static class SharedResources
	{
		public interface iSLPConnection
		{
			bool connectTo(string com);
			bool connectTo(string ip, string port);
			void closeConnection();
			/// <summary>True when the controller answers.</summary>
			bool ping();
			/// <summary>Sends a command and gives the value of its reply, or null when none comes.</summary>
			string sendAndRx(string message);
			void sendBytes(byte[] buffer);
			/// <summary>One message that is waiting, framing included, or "" when there is none.</summary>
			string tryOnceToRx(bool tolerateErrors);
			/// <summary>True when the controller knows the command.</summary>
			bool isSupported(string message);
		}

		public static class connection
		{
			/// <summary>
			/// 1 gives a serial link, 2 a UDP link; any other type gets a serial link that its callers
			/// leave unopened.
			/// </summary>
			public static iSLPConnection generate(int connType)
			{
				return connType == 2 ? new UdpLink() : (iSLPConnection)new SerialLink();
			}
		}

		const int timeoutMs = 1000;
		const string unknownCommand = "ERR";
		static readonly Encoding text = Encoding.GetEncoding(28591);

		abstract class Link : iSLPConnection
		{
			public virtual bool connectTo(string com) { return false; }
			public virtual bool connectTo(string ip, string port) { return false; }
			public abstract void closeConnection();
			public abstract void sendBytes(byte[] buffer);
			/// <summary>Reads one message up to '#'; null when wait is false and nothing is waiting.</summary>
			protected abstract string Receive(bool wait);

			public bool ping()
			{
				return sendAndRx("!seletek tversion#") != null;
			}

			public string sendAndRx(string message)
			{
				try {
					sendBytes(text.GetBytes(message));
					string reply = Receive(true);
					// The value stands between the first ':' and the closing '#'.
					int colon = reply.IndexOf(':');
					return reply.Substring(colon + 1, reply.Length - colon - 2);
				} catch (Exception) {
					return null;
				}
			}

			public string tryOnceToRx(bool tolerateErrors)
			{
				try {
					return Receive(false) ?? "";
				} catch (Exception) when (tolerateErrors) {
					return "";
				}
			}

			public bool isSupported(string message)
			{
				string reply = sendAndRx(message);
				return reply != null && reply != unknownCommand;
			}
		}

		sealed class SerialLink : Link
		{
			SerialPort port;

			public override bool connectTo(string com)
			{
				try {
					port = new SerialPort(com, 115200) { ReadTimeout = timeoutMs, WriteTimeout = timeoutMs, Encoding = text };
					port.Open();
					return true;
				} catch (Exception) {
					port = null;
					return false;
				}
			}

			public override void closeConnection()
			{
				port?.Close();
				port = null;
			}

			public override void sendBytes(byte[] buffer)
			{
				port.Write(buffer, 0, buffer.Length);
			}

			protected override string Receive(bool wait)
			{
				return wait || port.BytesToRead > 0 ? port.ReadTo("#") + "#" : null;
			}
		}

		sealed class UdpLink : Link
		{
			UdpClient udp;

			public override bool connectTo(string ip, string port)
			{
				try {
					udp = new UdpClient();
					udp.Client.ReceiveTimeout = timeoutMs;
					udp.Connect(ip, int.Parse(port));
					return true;
				} catch (Exception) {
					udp = null;
					return false;
				}
			}

			public override void closeConnection()
			{
				udp?.Close();
				udp = null;
			}

			public override void sendBytes(byte[] buffer)
			{
				udp.Send(buffer, buffer.Length);
			}

			protected override string Receive(bool wait)
			{
				if (!wait && udp.Available == 0)
					return null;
				IPEndPoint from = null;
				return text.GetString(udp.Receive(ref from));
			}
		}
	}
}
