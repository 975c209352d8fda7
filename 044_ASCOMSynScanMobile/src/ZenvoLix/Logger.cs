using ASCOM.Utilities;

namespace ZenvoLix
{
    // a simple class that wraps ASCOM.Utilities.TraceLogger
    // it prepends the thread ID to each log message, since some ASCOM API calls may result in multithreaded access to the driver
    class Logger
    {
        public static TraceLogger Tl;

        public static void LogMessage(string identifier, string message, params object[] args)
        {
            // Logging is opt-in: while Tl is unset, calls return before formatting, so messages
            // cost nothing and malformed format strings never throw.
            if (Tl == null)
            {
                return;
            }

            // Braces in message are format placeholders; literal braces must be doubled.
            var msg = string.Format(message, args);
            var logMsg = string.Format("TID={0}: {1}", System.Threading.Thread.CurrentThread.ManagedThreadId, msg);
            Tl.LogMessage(identifier, logMsg);
        }
    }
}
