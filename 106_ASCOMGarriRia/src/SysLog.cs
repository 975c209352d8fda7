/*
 * Appends timestamped comma-separated lines to one text file per day once StartLog has turned
 * logging on. StartLog stores the on/off flag and, when on, writes a dated separator line.
 * WriteLog formats each entry. Both pass through WriteFile, which serializes writers with a lock,
 * resolves the folder and keeps the file read-only between writes. I/O and formatting failures are
 * swallowed inside these methods.
 */
using System;
using System.Text;
using System.IO;

namespace ASCOM.GarriRia
{
    internal static class SysLog
    {
        private static object syncObject = new object();
        private static object syncObject2 = new object();

        public static class LOGLEVEL { public const int DEBUGINFO = 0; }
        private const string LogFileName = "AscomLog_";
        /// <summary>
        /// The folder is joined to the file name by plain concatenation, so a caller-set value must
        /// end with a separator. When empty, WriteFile fills in a default on first write, and that
        /// value then persists.
        /// </summary>
        public static string LogFolder = "";
        /// <summary>
        /// Stays false until StartLog(true) is called, so WriteLog writes nothing before then.
        /// </summary>
        private static bool bSaveLog ;

        // ログ記録開始
        // 記録するときは区切り行を書き込む
        public static void StartLog(bool savelog)
        {

            bSaveLog = savelog;
            if (bSaveLog)
            {
                DateTime dt = DateTime.Now;
                string str = "--- " + dt.ToString("yyyy/MM/dd HH:mm:ss") + " ------------------------------";
                WriteFile(str);
            }
        }

        public static void WriteLog(int no, string posi, string log)
        {
            if (bSaveLog)
            {
                try
                {
                    DateTime dt = DateTime.Now;
                    string str = "";
                    // Produces entries such as 09:05:07.042,3,posi,text, which line up with the
                    // four-column header row written to a new file.
                    str += dt.ToString("HH:mm:ss") + "." + dt.Millisecond.ToString("d3") + ",";
                    str += no.ToString() + ",";
                    str += posi + ",";
                    str += log;
                    WriteFile(str);
                }
                catch
                {

                }
            }
        }

        private static void WriteFile(string log)
        {
            lock (syncObject)
            {
                try
                {
                    DateTime dt = DateTime.Now;
                    if (LogFolder == "")
                    {
                        string fol = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\ASCOM\\LogCom";
                        if (!Directory.Exists(fol))
                        {
                            Directory.CreateDirectory(fol);
                        }
                        LogFolder = fol + "\\";
                    }
                    else
                    {
                        if (!Directory.Exists(LogFolder))
                        {
                            Directory.CreateDirectory(LogFolder);
                        }
                    }
                    string file;
                    file = LogFolder + LogFileName;
                    // The name comes from the time of each write, so a new file starts when the
                    // day changes.
                    file += dt.ToString("yyyyMMdd") + ".txt";

                    bool fexist = File.Exists(file);
                    if (fexist)
                    {
                        FileInfo info = new FileInfo(file);
                        // The file is left read-only after every write, so the flag must be
                        // cleared before the StreamWriter opens it for appending.
                        info.IsReadOnly = false;
                    }
                    StreamWriter sw = new StreamWriter(file, fexist, Encoding.GetEncoding("Shift_JIS"));
                    if (!fexist)
                    {
                        sw.WriteLine("時刻,No,コマンド,内容");
                    }
                    sw.WriteLine(log);
                    sw.Close();

                    FileInfo info2 = new FileInfo(file);
                    info2.IsReadOnly = true;
                }
                catch
                {

                }
            }
        }

    }
}
