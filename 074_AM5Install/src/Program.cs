/*
 * Registers a COM AppID in HKEY_CLASSES_ROOT for one ProgID. It resolves the ProgID to its CLSID
 * and points that CLSID key at the AppID. It then creates the AppID key and an alias key named
 * after the executable, both carrying the class description. Any failure sets the process exit
 * code to 1; otherwise it stays 0.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace AM5Install
{
    class Program
    {
        /// <summary>
        /// Process exit code; SetReturnCode keeps only the first nonzero value.
        /// </summary>
        static int ReturnCode = 0;

        [DllImport("ole32.dll")]
        private static extern int CLSIDFromProgID([MarshalAs(UnmanagedType.LPWStr)] string lpszProgID,
                                                 out Guid pclsid);

        static void Main(string[] args)
        {
            Console.WriteLine("Begin to install ZALDETIA Mount");

            //0. 复制ProgID注册项到AppId注册项
            AddAppID("ASCOM.TorlaRio.Telescope", "ASCOM.TorlaRio.Server.exe", "{6A9332DD-0D01-47C5-A84B-DC1C8D21EC90}");

            Console.WriteLine("Over");
            Environment.ExitCode = ReturnCode;
        }

        static private void AddAppID(string progID, string exeName, string sAPPID)
        {
            Guid PID;
            CLSIDFromProgID(progID, out PID);
            // GuidConverter gives the bare GUID text, so braces are added to match the CLSID
            // subkey name.
            string sPID = "{" + new GuidConverter().ConvertToString(PID) + "}";

            RegistryKey oKey = null;
            RegistryKey oSubkey = null;
            RegistryKey eSubkey = null;

            try
            {
                // OpenSubKey returns null for a missing key, so the next SetValue throws and the
                // catch sets exit code 1.
                oKey = Registry.ClassesRoot.OpenSubKey("CLSID\\" + sPID, RegistryKeyPermissionCheck.ReadWriteSubTree);
                oKey.SetValue("AppId", sAPPID);

                oSubkey = Registry.ClassesRoot.CreateSubKey("APPID\\" + sAPPID, RegistryKeyPermissionCheck.ReadWriteSubTree);
                // The empty name targets the default value, copying the class description from the
                // CLSID key.
                oSubkey.SetValue("", oKey.GetValue(""));
                oSubkey.SetValue("AppId", sAPPID);
                oSubkey.SetValue("AuthenticationLevel", 1, RegistryValueKind.DWord);

                if (exeName != "")
                {
                    // Registry key names are case-insensitive, so this key sits under the same
                    // parent as the "APPID" key above.
                    eSubkey = Registry.ClassesRoot.CreateSubKey("AppId\\" + exeName, RegistryKeyPermissionCheck.ReadWriteSubTree);
                    eSubkey.SetValue("", oKey.GetValue(""));
                    eSubkey.SetValue("AppId", sAPPID);
                }
            }
            catch (Exception)
            {
                // Values written before the exception stay in the registry.
                SetReturnCode(1);
            }
            finally
            {
                if (oKey != null)
                    oKey.Close();
                if (oSubkey != null)
                    oSubkey.Close();
                if (eSubkey != null)
                    eSubkey.Close();
            }
        }

        static void SetReturnCode(int RC)
        {
            // The first error code wins; later calls cannot overwrite it.
            if (ReturnCode == 0)
                ReturnCode = RC;
        }
    }
}
