// Stand-in for ASCOM.Utilities.Profile (ASCOM Platform): the per-driver settings store, kept in files
// instead of the Windows registry. Only the members that the project's drivers call.
//
// Layout: the root folder is the ASCOM_PROFILE environment variable, else ~/.ascom/Profile.
//   <root>/<DeviceType> Drivers/<ProgId>.xml   one file per driver, e.g. "Focuser Drivers/ASCOM.X.Focuser.xml"
//   <Driver>
//     <Value Name="">description given to Register</Value>
//     <Value Name="ComPort">COM3</Value>
//     <SubKey Name="cam1"><Value Name="Gain">12</Value></SubKey>
//   </Driver>
// A driver is registered while its file exists. Each change is written to a temporary file and renamed
// over the old one, so other processes always read a whole file.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ASCOM.Utilities
{
    public class Profile : IDisposable
    {
        static readonly object fileLock = new object();

        /// <summary>Device type of the drivers addressed ("Telescope", "Focuser", ...).</summary>
        public string DeviceType { get; set; } = "Telescope";

        internal static string Root
        {
            get
            {
                string root = Environment.GetEnvironmentVariable("ASCOM_PROFILE");
                if (string.IsNullOrEmpty(root))
                    root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".ascom", "Profile");
                return root;
            }
        }

        internal static string TypeFolder(string deviceType) => Path.Combine(Root, deviceType + " Drivers");

        string FileOf(string driverId)
        {
            if (string.IsNullOrEmpty(driverId)) throw new Exceptions.InvalidValueException("DriverID is empty");
            return Path.Combine(TypeFolder(DeviceType), driverId + ".xml");
        }

        static XElement Load(string file)
        {
            try { return File.Exists(file) ? XElement.Load(file) : null; }
            catch (FileNotFoundException) { return null; }
        }

        static XElement Key(XElement driver, string subKey, bool create)
        {
            if (driver == null || string.IsNullOrEmpty(subKey)) return driver;
            XElement key = driver.Elements("SubKey").FirstOrDefault(e => (string)e.Attribute("Name") == subKey);
            if (key == null && create) driver.Add(key = new XElement("SubKey", new XAttribute("Name", subKey)));
            return key;
        }

        static XElement ValueOf(XElement key, string name) =>
            key?.Elements("Value").FirstOrDefault(e => (string)e.Attribute("Name") == (name ?? ""));

        // Read-modify-write of one driver file; the change is made visible by an atomic rename.
        void Change(string driverId, Action<XElement> change)
        {
            string file = FileOf(driverId);
            lock (fileLock)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(file));
                using (CrossProcessLock(file))
                {
                    XElement driver = Load(file) ?? new XElement("Driver");
                    change(driver);
                    string tmp = file + "." + System.Diagnostics.Process.GetCurrentProcess().Id + ".tmp";
                    File.WriteAllText(tmp, driver.ToString());
                    if (File.Exists(file)) File.Replace(tmp, file, null); else File.Move(tmp, file);
                }
            }
        }

        // A driver and a program beside it (a companion that answers through the Profile) change one file at
        // once: "<file>.lock", made only where none exists, keeps the other process's change from being lost.
        // One left by a killed process is taken over after a second.
        static IDisposable CrossProcessLock(string file)
        {
            for (int i = 0; ; i++)
            {
                try { return new FileStream(file + ".lock", FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose); }
                catch (IOException) when (i < 1000)
                {
                    if (i == 500) File.Delete(file + ".lock"); else System.Threading.Thread.Sleep(2);
                }
            }
        }

        public string GetValue(string DriverID, string Name) => GetValue(DriverID, Name, "");

        /// <summary>The stored value, or "" when there is none.</summary>
        public string GetValue(string DriverID, string Name, string SubKey)
        {
            lock (fileLock)
                return (string)ValueOf(Key(Load(FileOf(DriverID)), SubKey, false), Name) ?? "";
        }

        /// <summary>The stored value; when there is none, DefaultValue is stored and returned.</summary>
        public string GetValue(string DriverID, string Name, string SubKey, string DefaultValue)
        {
            lock (fileLock)
            {
                XElement v = ValueOf(Key(Load(FileOf(DriverID)), SubKey, false), Name);
                if (v != null) return v.Value;
                if (DefaultValue != null) WriteValue(DriverID, Name, DefaultValue, SubKey);
                return DefaultValue;
            }
        }

        public void WriteValue(string DriverID, string Name, string Value) => WriteValue(DriverID, Name, Value, "");

        public void WriteValue(string DriverID, string Name, string Value, string SubKey)
        {
            Change(DriverID, driver =>
            {
                XElement key = Key(driver, SubKey, true);
                XElement v = ValueOf(key, Name);
                if (v == null) key.Add(v = new XElement("Value", new XAttribute("Name", Name ?? "")));
                v.Value = Value ?? "";
            });
        }

        public void CreateSubKey(string DriverID, string SubKey) => Change(DriverID, driver => Key(driver, SubKey, true));

        public void DeleteValue(string DriverID, string Name, string SubKey)
        {
            Change(DriverID, driver => ValueOf(Key(driver, SubKey, false), Name)?.Remove());
        }

        /// <summary>Registers the driver under the current DeviceType; the description is its unnamed value.</summary>
        public void Register(string DriverID, string DescriptiveName) => WriteValue(DriverID, "", DescriptiveName);

        public void Unregister(string DriverID)
        {
            lock (fileLock) File.Delete(FileOf(DriverID));
        }

        public bool IsRegistered(string DriverID) => File.Exists(FileOf(DriverID));

        /// <summary>ProgId and description of every driver registered for a device type (used by the Chooser).</summary>
        internal static List<KeyValuePair<string, string>> Drivers(string deviceType)
        {
            var list = new List<KeyValuePair<string, string>>();
            string folder = TypeFolder(deviceType);
            if (!Directory.Exists(folder)) return list;
            var p = new Profile { DeviceType = deviceType };
            foreach (string file in Directory.GetFiles(folder, "*.xml").OrderBy(f => f))
            {
                string id = Path.GetFileNameWithoutExtension(file);
                list.Add(new KeyValuePair<string, string>(id, p.GetValue(id, "")));
            }
            return list;
        }

        /// <summary>Every driver registered for a device type: KeyValuePair items, Key the ProgId, Value the description.</summary>
        public ArrayList RegisteredDevices(string DeviceType) => new ArrayList(Drivers(DeviceType).Select(d => new KeyValuePair(d.Key, d.Value)).ToArray());

        public void Dispose() { }
    }

    /// <summary>A ProgId and its description, as RegisteredDevices lists them.</summary>
    public class KeyValuePair
    {
        public KeyValuePair(string Key, string Value) { this.Key = Key; this.Value = Value; }
        public string Key { get; set; }
        public string Value { get; set; }
    }
}
