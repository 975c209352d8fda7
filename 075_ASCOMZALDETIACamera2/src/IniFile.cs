using System;
using System.Runtime.InteropServices;
using System.Text;

namespace ASCOM.ZALDETIACamera2
{
    /// <summary>
    /// Thin wrapper over the Win32 private-profile functions, for the camera's config file under the user's local
    /// application data folder. Sections are camera names (gain, offset, USB limit, mono bin, anti-dew) and serial
    /// numbers in hex (fan speed, LED).
    /// </summary>
    public class IniFile
    {
        private string path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\GARRINIX\ZALDETIACamera.ini";

        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

        public void writeValue(string Section, string Key, string Value)
        {
            WritePrivateProfileString(Section, Key, Value, this.path);
        }

        /// <summary>
        /// A missing key reads as "".
        /// </summary>
        public string readValue(string Section, string Key)
        {
            StringBuilder temp = new StringBuilder(255);
            GetPrivateProfileString(Section, Key, "", temp, 255, this.path);
            return temp.ToString();
        }

        /// <summary>
        /// A fan speed or LED brightness; a missing one reads as full, "255".
        /// </summary>
        public string readValueLedOrFanSpeed(string Section, string Key)
        {
            StringBuilder temp = new StringBuilder(255);
            GetPrivateProfileString(Section, Key, "255", temp, 255, this.path);
            return temp.ToString();
        }
    }
}
