/*
 * Reads and writes filter-wheel settings as key/value pairs in two Windows INI files under the
 * local application data folder, through the kernel32 profile-string functions. Settings go to
 * config.ini, grouped into one section per serial string, and writeLog writes to a separate
 * log.ini. writeDefaultIni creates the folder and adds any missing Unidirectional, Slot and
 * FocusOffset keys. It treats an empty result from readValue as a missing key, so values that
 * already exist are kept.
 */
using System;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;


namespace ASCOM.EFW2
{
    public class IniFile
    {
        /// <summary>
        /// Both paths are fixed when the object is created, and writeDefaultIni is the only member
        /// that creates the folder they point into.
        /// </summary>
        private string path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\ZWO\config.ini";
        private string pathLog = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\ZWO\log.ini";
        public const string KeySlotName = "SlotName";
        public const string KeyFocusOffsets = "FocusOffsets";

        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, System.Text.StringBuilder retVal, int size, string filePath);
        //构造方法
        public IniFile()
        {

        }

        public void writeValue(string Section, string Key, string Value)
        {
            // That one literal serial is stored under section EFW, so readValue applies the same
            // mapping to find the values again.
            if (Section == "0000000000000000")
            {
                Section = "EFW";
            }
            WritePrivateProfileString(Section, Key, Value, this.path);
        }

        public void writeLog(string Section, string Key, string Value)
        {

            // The section is used as given here, without the EFW mapping that config.ini reads and
            // writes apply.
            WritePrivateProfileString(Section, Key, Value, this.pathLog);
        }

        /// <summary>
        /// 读取INI文件
        /// </summary>
        /// <param name="Section">项目名称(如 [TypeName] )</param>
        /// <param name="Key">键</param>
        public string readValue(string Section, string Key)
        {
            if(Section == "0000000000000000")
            {
                Section = "EFW";
            }
            System.Text.StringBuilder temp = new System.Text.StringBuilder(255);
            // The buffer holds 255 characters, and longer values come back truncated. Because the
            // default is "", a missing key or section yields an empty string, which
            // writeDefaultIni reads as "not yet set".
            GetPrivateProfileString(Section, Key, "", temp, 255, this.path);
            return temp.ToString();
        }

        public void writeDefaultIni(string SN, int slotNum)
        {
            FileInfo fi = new FileInfo(this.path);

            string directoryName = fi.DirectoryName;


            // The config folder is created before any write, because the profile-string API does
            // not create directories.
            bool isExists = System.IO.Directory.Exists(directoryName);
            if (!isExists)
            {
                System.IO.Directory.CreateDirectory(directoryName);
            }
            // For this serial the defaults go under section EFW and always cover eight slots,
            // whatever slotNum is.
            if (SN == "0000000000000000")
            {
                string str = "EFW";

                string strUnidirectional = "Unidirectional";
                if (readValue(str, strUnidirectional) == "")
                {
                    writeValue(str, strUnidirectional, "False");
                }
                // Each key is written only when it is absent, so running this again keeps names
                // and offsets the user has edited. Slot n defaults to the name "n" and FocusOffset
                // n to "0", for example Slot3=3 and FocusOffset3=0.
                for (int i =0;i< 8; i++)
                {
                    string strSlot = "Slot" +(i+1).ToString();
                    if (readValue(str, strSlot) == "")
                    {
                        writeValue(str, strSlot, (i+1).ToString());
                        
                    }

                    string strFocusOffset = "FocusOffset" + (i + 1).ToString();
                    if (readValue(str, strFocusOffset) == "")
                    {
                        writeValue(str, strFocusOffset, "0");
                    }
                }
                return;
            }

            string strTmpUnidirectional = "Unidirectional";
            if (readValue(SN, strTmpUnidirectional) == "")
            {
                writeValue(SN, strTmpUnidirectional, "False");
            }
            // Keys 1 to slotNum are filled, so with slotNum 5, Slot1 to Slot5 get "1" to "5". A
            // slotNum of zero or less adds only Unidirectional.
            for (int i = 0; i < slotNum; i++)
            {
                string strTmpSlot = "Slot" + (i+1).ToString();
                if (readValue(SN, strTmpSlot) == "")
                {
                    writeValue(SN, strTmpSlot, (i + 1).ToString());
                }

                string strFocusOffset = "FocusOffset" + (i + 1).ToString();
                if (readValue(SN, strFocusOffset) == "")
                {
                    writeValue(SN, strFocusOffset, "0");
                }
            }
        }
    }
}
