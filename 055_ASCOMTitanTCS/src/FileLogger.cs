using System;
using System.Globalization;
using ASCOM.Utilities;

namespace ASCOM.TitanTCS
{
    /// <summary>
    /// Log levels, least to most detailed: a line is written when its type is at or below the level set.
    /// </summary>
    public enum LogType
    {
        None,
        Fatal,
        Base,
        Info,
        DriverAccess,
        Transaction,
        Data,
        Debug,
        Full
    }

    /// <summary>
    /// The driver's log: lines go to the ASCOM trace log file named after the application, and to the
    /// console as well when asked. Write starts or continues a line, WriteLine ends it.
    /// </summary>
    public class FileLogger
    {
        readonly object sync = new object();
        TraceLogger tl;
        LogType level;
        bool console;
        bool lineOpen;

        public FileLogger(string app, LogType type, bool useConsole)
        {
            Init(app, type, useConsole);
        }

        public void Init(string app, LogType type, bool useConsole)
        {
            lock (sync)
            {
                if (tl == null)
                {
                    tl = new TraceLogger("", app);
                }
                console = useConsole;
                Level(type);
            }
        }

        public void Level(LogType type)
        {
            level = type;
            tl.Enabled = type != LogType.None;
        }

        public void Write(LogType type, string format, params object[] args)
        {
            Output(type, format, args, false);
        }

        public void WriteLine(LogType type, string format, params object[] args)
        {
            Output(type, format, args, true);
        }

        void Output(LogType type, string format, object[] args, bool endLine)
        {
            if (type > level || level == LogType.None)
            {
                return;
            }

            // A text without arguments is written as it is, braces and all (raw replies are logged so).
            string text = (args == null || args.Length == 0) ? format : string.Format(CultureInfo.InvariantCulture, format, args);
            lock (sync)
            {
                if (endLine)
                {
                    if (lineOpen) tl.LogFinish(text); else tl.LogMessage(type.ToString(), text);
                }
                else
                {
                    if (lineOpen) tl.LogContinue(text); else tl.LogStart(type.ToString(), text);
                }
                lineOpen = !endLine;

                if (console)
                {
                    if (endLine) Console.WriteLine(text); else Console.Write(text);
                }
            }
        }
    }
}
