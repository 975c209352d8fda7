/*
 * Formats a message with string.Format and writes it to the shared TraceLogger, ignoring any
 * logging exception. It returns the text as "identifier: message" so callers can reuse it.
 */
using ASCOM.Utilities;

namespace ASCOM.ElbeRa
{
	static class Log
	{
		internal static TraceLogger trace = new TraceLogger(null, "ElbeRa");

		internal static string Message(string identifier, string fmtstr, params object[] args)
		{
			string msg = string.Format(fmtstr, args);
			try { trace.LogMessage(identifier, msg); } catch { }
			return string.Format("{0}: {1}", identifier, msg);
		}

		internal static string Issue(string identifier, string fmtstr, params object[] args)
		{
			string msg = string.Format(fmtstr, args);
			try { trace.LogMessageCrLf(identifier, msg); } catch { }
			return string.Format("{0}: {1}", identifier, msg);
		}
	}
}
