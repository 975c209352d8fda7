/*
 * Keeps one process-wide link to the dome controller and turns driver calls into framed text
 * commands sent over it. Connect builds the link from Dome settings and marks it up. After that,
 * every send and receive goes through the shared _connection, while commIsUp and lastStatusCheck
 * track whether the link is alive. Each send stamps lastStatusCheck, so a status check made within
 * refreshPeriodMs of recent traffic skips the ping. Connect must have run before the send methods
 * are used, since they call _connection without a null check.
 */
using System;
using ASCOM.Utilities;

namespace ASCOM.Beaver
{
	public static class BeaverHelper
	{
		/// <summary>
		/// Shared by all callers; it is null until Connect runs and again after Disconnect.
		/// </summary>
		private static iSLPConnection _connection = null;
		private static bool commIsUp = false;
		/// <summary>
		/// Starts at a fixed past time so the first UpdateConnStatus after Connect always pings.
		/// </summary>
		private static DateTime lastStatusCheck = new DateTime(2020, 1, 1);
		/// <summary>
		/// Window in which a recent ping or send counts as proof the link is up; with 2000, a
		/// status call made 1500 ms after a send returns true without pinging.
		/// </summary>
		internal static int refreshPeriodMs = 2000;

		public static bool Connect()
		{
			// The link object is built before the type is checked, so an unknown type still
			// replaces _connection before the exception is thrown.
			_connection = connection.generate(Dome.connType);
			// Type 1 opens a serial port and type 2 a UDP endpoint; any other value throws.
			if (Dome.connType == 1) {
				LogWrite($"Connect to COM {Dome.comPort}");
				if (_connection.connectTo(Dome.comPort)) {
					// commIsUp must be set before UpdateConnStatus, which returns false at once
					// while it is false.
					commIsUp = true;
					return UpdateConnStatus();
				} else {
					return false;
				}
			} else if (Dome.connType == 2) {
				LogWrite($"Connect to UDP {Dome.ip}:{Dome.puerto}");
				if (_connection.connectTo(Dome.ip, Dome.puerto)) {
					commIsUp = true;
					return UpdateConnStatus();
				} else {
					return false;
				}
			} else {
				throw new Exception("Unknown connection type");
			}
		}

		public static void Disconnect()
		{
			// Cleared first, so status and receive calls report the link as down from this point
			// on.
			commIsUp = false;
			if (_connection != null) {
				LogWrite("Disconnect");
				_connection.closeConnection();
				_connection = null;
			}
		}

		public static bool UpdateConnStatus()
		{
			if (_connection == null || !commIsUp) {
				return false;
			}
			DateTime now = DateTime.UtcNow;
			if ((now - lastStatusCheck).TotalMilliseconds < refreshPeriodMs)
				return true;			// Connection is open
			// A failed ping sets commIsUp to false; from then on the first test at the top returns
			// false until Connect runs again.
			if (!(commIsUp = _connection.ping())) {
				// Non responsive connection. We close it so the next call at least try to ping.
				_connection.closeConnection();
			}
			// Stamped whether the ping passed or failed, which restarts the refresh window.
			lastStatusCheck = now;
			return commIsUp;
		}

		public static bool ConnStatus => UpdateConnStatus();

		public static string SendString(string message)
		{
			LogCommunications(true, message);
			string rxData = _connection.sendAndRx(message);
			LogCommunications(false, rxData);
			// A null reply is taken as a dead link; the connection is closed only if it was still
			// marked up, so it is not closed twice.
			if (rxData == null) {
				if (commIsUp) {
					_connection.closeConnection();
				}
				commIsUp = false;
			}
			// Stamped even after a failed reply; since commIsUp is then false, status calls still
			// report the link as down.
			lastStatusCheck = DateTime.UtcNow;
			return rxData;
		}

		public static string SendDomeCommand(string command)
		{
			// Wraps the command in the dome frame, e.g. "gotoaz" becomes "!dome gotoaz#".
			return SendString(CreateDomeCommand(command));
		}
		public static string SendDomeCommand(string command, string value)
		{
			return SendString(CreateDomeCommand(command, value));
		}
		public static string SendGenericCommand(string command, bool raw)
		{
			// Raw text goes out unchanged; otherwise only the start and end marks are added, e.g.
			// "status" becomes "!status#" with no group word.
			if (raw) {
				return SendString(command);
			} else {
				return SendString("!" + command + "#");
			}
		}
		public static void SendBytes(byte[] buffer)
		{
			// Counts as traffic for the refresh window, although no reply is read here.
			lastStatusCheck = DateTime.UtcNow;
			LogCommunications(true, string.Format("{0} bytes", buffer.Length));
			_connection.sendBytes(buffer);
		}
		public static string TryOnceToRx(bool tolerateErrors = false)
		{
			// While the link is down this returns an empty string without touching _connection.
			if (commIsUp) {
				string ret = _connection.tryOnceToRx(tolerateErrors);
				LogCommunications(false, ret);
				return ret;
			} else {
				return "";
			}
		}

		private static string CreateDomeCommand(string command)
		{
			return "!" + DomeConfiguration.domeGroup + " " + command + "#";
		}

		private static string CreateDomeCommand(string command, string value)
		{
			// A null or empty value gives the same frame as the one-argument form; otherwise the
			// value follows after one space, e.g. "gotoaz" with "120" gives "!dome gotoaz 120#".
			if (value == "" || value == null) {
				return "!" + DomeConfiguration.domeGroup + " " + command + "#";
			} else {
				return "!" + DomeConfiguration.domeGroup + " " + command + " " + value + "#";
			}
		}

		public static void LogWrite(string logMessage)
		{
			Loco.Utils.LogWrite(DomeConfiguration.logFileName, logMessage);
		}

		public static void LogException(string context, Exception ex)
		{
			LogWrite(string.Format("{0} error: {1}", context, ex.Message));
			// The stack trace goes on its own log line; a missing trace writes an empty line.
			LogWrite(ex.StackTrace ?? "");
		}

		private static void LogCommunications(bool tx, string message) {
		}
	}

	/// <summary>
	/// Holds the command words sent inside dome frames and the log file suffix; chini and chend
	/// match the "!" and "#" that CreateDomeCommand writes literally.
	/// </summary>
	internal class DomeConfiguration
	{
		public readonly static string logFileName = "_ASCOM.Beaver.log";
		public readonly static string driverName = "Beaver Belvavio ASCOM Driver";
		public readonly static string init = "init";
		public readonly static string gotoaz = "gotoaz";
		public readonly static string getaz = "getaz";
		public readonly static string setaz = "setaz";
		public readonly static string openshutter = "openshutter";
		public readonly static string closeshutter = "closeshutter";
		public readonly static string shutterstatus = "shutterstatus";
		public readonly static string gohome = "gohome";
		public readonly static string gopark = "gopark";
		public readonly static string athome = "athome";
		public readonly static string atpark = "atpark";
		public readonly static string setpark = "setpark";
		public readonly static string status = "status";
		public readonly static string abort = "abort";
		public readonly static string autocalrot = "autocalrot";
		public readonly static string autocalshutter = "autocalshutter";
		public readonly static string setshutterip = "setshutterip";
		public readonly static string getshutterenable = "getshutterenable";
		public readonly static string getshutterbattery = "getshutterbattery";

		public const string chini = "!";
		public const string domeGroup = "dome";
		public const string chend = "#";
	}
}
