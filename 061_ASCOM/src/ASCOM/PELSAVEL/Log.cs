using ASCOM.Utilities;

namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// The driver's trace log: a file under the ASCOM log folder, always written.
    /// </summary>
    internal static class Log
    {
        static readonly TraceLogger trace = new TraceLogger("", "PELSAVEL") { Enabled = true };

        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            trace.LogMessage(identifier, args.Length == 0 ? message : string.Format(message, args));
        }
    }
}
