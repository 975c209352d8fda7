using ASCOM.Utilities;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// The driver's trace, shared by the mount, its telescope and its focuser; the TraceEnabled setting switches
    /// it on. A message without arguments is logged as it stands, and a logging failure never reaches the caller.
    /// </summary>
    static class Log
    {
        internal static TraceLogger trace = new TraceLogger(null, "Dorrovan");

        internal static void LogMessageFormat(string identifier, string format, params object[] args)
        {
            try { trace.LogMessage(identifier, args.Length == 0 ? format : string.Format(format, args)); } catch { }
        }

        internal static void LogIssueFormat(string identifier, string format, params object[] args)
        {
            try { trace.LogIssue(identifier, args.Length == 0 ? format : string.Format(format, args)); } catch { }
        }
    }
}
