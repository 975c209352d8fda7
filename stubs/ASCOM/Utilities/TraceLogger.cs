// Stand-in for ASCOM.Utilities.TraceLogger (ASCOM Platform): a plain text log of timestamped lines,
// written only while Enabled. Only the members that the project's drivers call.
//
// Folder: one a day, "Logs yyyy-MM-dd", inside the folder that the ASCOM_LOGS environment variable names,
// else inside ~/ASCOM. File: "ASCOM.<LogFileType>.HHmm.ssfff.txt", made on the first line written;
// a non-empty LogFileName given to the constructor is used as the file instead.
// Line: "HH:mm:ss.fff <identifier padded to IdentifierWidth> <message>".
using System;
using System.IO;

namespace ASCOM.Utilities
{
    public class TraceLogger : Interfaces.ITraceLogger, IDisposable
    {
        readonly object sync = new object();
        readonly string logFileType;
        string logFileName, logFilePath;
        StreamWriter writer;
        bool lineOpen;

        public TraceLogger() : this("", "Default") { }

        public TraceLogger(string LogFileType) : this("", LogFileType) { }

        public TraceLogger(string LogFileName, string LogFileType)
        {
            logFileName = LogFileName ?? "";
            logFileType = string.IsNullOrEmpty(LogFileType) ? "Default" : LogFileType;
        }

        public bool Enabled { get; set; }

        /// <summary>Width that identifiers are padded to.</summary>
        public int IdentifierWidth { get; set; } = 25;

        /// <summary>Folder the log file goes into (a Windows-style path has its '\' read as '/').</summary>
        public string LogFilePath
        {
            get
            {
                if (logFilePath != null) return logFilePath;
                string root = Environment.GetEnvironmentVariable("ASCOM_LOGS");
                if (string.IsNullOrEmpty(root))
                    root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "ASCOM");
                return Path.Combine(root, "Logs " + DateTime.Now.ToString("yyyy-MM-dd"));
            }
            set { logFilePath = value?.Replace('\\', '/'); }
        }

        /// <summary>Full name of the log file ("" until the first line is written).</summary>
        public string LogFileName => logFileName;

        void Write(string text, bool newLine)
        {
            if (!Enabled) return;
            lock (sync)
            {
                // Mono finalizes the file at exit, maybe before a driver's finalizer logs: open it again.
                if (writer != null && !writer.BaseStream.CanWrite) writer = null;
                if (writer == null)
                {
                    if (logFileName == "")
                        logFileName = Path.Combine(LogFilePath, "ASCOM." + logFileType + "." + DateTime.Now.ToString("HHmm.ssfff") + ".txt");
                    string dir = Path.GetDirectoryName(Path.GetFullPath(logFileName));
                    Directory.CreateDirectory(dir);
                    writer = new StreamWriter(new FileStream(logFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)) { AutoFlush = true };
                }
                if (newLine) writer.WriteLine(text); else writer.Write(text);
            }
        }

        string Head(string identifier) => DateTime.Now.ToString("HH:mm:ss.fff") + " " + (identifier ?? "").PadRight(IdentifierWidth) + " ";

        static string OneLine(string message) => (message ?? "").Replace("\r", "\\r").Replace("\n", "\\n");

        public void LogMessage(string Identifier, string Message) => LogMessage(Identifier, Message, false);

        /// <summary>Logs one line; control characters are shown as \r, \n unless HexDump asks for hex bytes after the text.</summary>
        public void LogMessage(string Identifier, string Message, bool HexDump)
        {
            string text = OneLine(Message);
            if (HexDump)
                text += "  (HEX " + BitConverter.ToString(System.Text.Encoding.GetEncoding(1252).GetBytes(Message ?? "")).Replace('-', ' ') + ")";
            EndOpenLine();
            Write(Head(Identifier) + text, true);
        }

        /// <summary>Logs the message as it is, line breaks included.</summary>
        public void LogMessageCrLf(string Identifier, string Message)
        {
            EndOpenLine();
            Write(Head(Identifier) + Message, true);
        }

        public void LogIssue(string Identifier, string Message) => LogMessage(Identifier, "Issue: " + Message);

        /// <summary>Starts a line that LogContinue adds to and LogFinish ends.</summary>
        public void LogStart(string Identifier, string Message)
        {
            EndOpenLine();
            Write(Head(Identifier) + OneLine(Message), false);
            lineOpen = Enabled;
        }

        public void LogContinue(string Message) => Write(OneLine(Message), false);

        public void LogFinish(string Message)
        {
            Write(OneLine(Message), true);
            lineOpen = false;
        }

        void EndOpenLine()
        {
            if (lineOpen) { Write("", true); lineOpen = false; }
        }

        public void Dispose()
        {
            lock (sync)
            {
                writer?.Dispose();
                writer = null;
            }
        }
    }
}
