// The log of the hub's drivers and of its derotation (namespace Optec, as the drivers name it): each entry is a line
// of an ASCOM trace log, ASCOM.AltAzDS.<time>.txt in the ASCOM log folder, marked with its level.
using System;
using ASCOM.Utilities;

namespace Optec
{
    internal static class EventLogger
    {
        static readonly TraceLogger log = new TraceLogger("", "AltAzDS") { Enabled = true };

        public static void LogInfo(string message) => log.LogMessage("Info", message);
        public static void LogVerbose(string message) => log.LogMessage("Verbose", message);
        public static void LogWarning(string message) => log.LogMessage("Warning", message);
        public static void LogError(string message) => log.LogMessage("Error", message);
        public static void LogMessage(Exception ex) => log.LogMessage("Error", ex.ToString());
        public static void LogMessage(Exception ex, string message) => log.LogMessage("Error", message + ": " + ex);
    }
}
