/*
 * Writes timestamped, comma-separated log lines to a daily text file, but only after
 * StartLog(true). WriteLog formats each line. WriteFile serializes writers under syncObject,
 * resolves the folder, appends to the day's file and adds a header row when the file is new. The
 * file is marked read-only after every write and cleared before the next one. All errors are
 * swallowed.
 */
using System;
using System.IO;
using System.Text;

namespace ASCOM.StarBookTen
{
    static class SysLog
    {
        private static object syncObject = new object();
        private static object syncObject2 = new object();
        private const string LogFileName = "AscomLog_";
        public static string LogFolder = "";

        /// <summary>
        /// Stays false until StartLog(true) is called; until then WriteLog does nothing.
        /// </summary>
        static bool bSaveLog;

        public static void StartLog(bool savelog)
        {
            bSaveLog = savelog;
            
            if (bSaveLog)
            {
                var tm = DateTime.Now;
                WriteFile("--- " + tm.ToString("yyyy/MM/dd HH:mm:ss") + " ------------------------------");
            }
        }

        public static void WriteLog(int no, string posi, string log)
        {
            if (bSaveLog)
            {
                try {
                    var tm = DateTime.Now;
                    string slog = "";
                    // Line layout is time with milliseconds, then no, posi and log, separated by
                    // commas to match the header row.
                    slog += tm.ToString("HH:mm:ss") + "." + tm.Millisecond.ToString("d3") + ",";
                    slog += no.ToString() + ",";
                    slog += posi + ",";
                    slog += log;
                    WriteFile(slog);
                } catch { }
            }
        }
        private static void WriteFile(string log)
        {
            lock (syncObject)
            {
                try {
                    var tm = DateTime.Now;

					// The default folder under the user's documents is resolved once and stored
					// with a trailing backslash. Later file names are built by plain
					// concatenation.
					if ( LogFolder == "" )
					{
						string logpath = Environment.GetFolderPath( Environment.SpecialFolder.Personal ) + @"\ASCOM\LogCom";
						if ( !Directory.Exists( logpath ) )
						{
							Directory.CreateDirectory( logpath );
						}
						LogFolder = logpath + @"\";
					}
					else if ( !Directory.Exists( LogFolder ) )
					{
						Directory.CreateDirectory( LogFolder );
					}

					var fileName = LogFolder + LogFileName;
                    fileName += tm.ToString("yyyyMMdd") + ".txt";
                    bool bExist = File.Exists(fileName);
                    // The read-only flag set after the previous write has to be cleared first, or
                    // opening the file for append would fail.
                    if (bExist)
                    {
                        FileInfo info = new FileInfo(fileName);
                        info.IsReadOnly = false;
                    }
                    var file = new StreamWriter(fileName, bExist, Encoding.GetEncoding("Shift_JIS"));
                    if (!bExist)
                    {
                        file.WriteLine("時刻,No,コマンド,内容");
                    }
                    file.WriteLine(log);
                    file.Close();
                    FileInfo info2 = new FileInfo(fileName);
                    info2.IsReadOnly = true;
                } catch { }
            }
        }
    }
}
