/*
 * Writes messages tagged with the thread id to a shared static TraceLogger, and does nothing until
 * Tl is assigned.
 */
using ASCOM.Utilities;
using System.Threading;


namespace ASCOM.SynScanMobile
{
    class Logger
    {
        public static TraceLogger Tl;

        public static void LogMessage(string identifier, string message, params object[] args)
        {
            if (Tl == null) return;

            string messageStr = string.Format(message, args);

            // For example, message "Port {0}" with arg 11880 on managed thread 5 becomes "TID=5:
            // Port 11880".
            var line = string.Format("TID={0}: {1}",
                Thread.CurrentThread.ManagedThreadId,
                messageStr);

            Tl.LogMessage(identifier, line);
        }
    }
}
