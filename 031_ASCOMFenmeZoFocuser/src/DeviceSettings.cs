using ASCOM.Utilities;

namespace ASCOM.FenmeZo.Focuser
{
    /// <summary>
    /// The driver's settings in the ASCOM Profile: the COM port of the lens controller and the trace flag. A port that is
    /// set is written at once, so a setup dialog in another process hands it to the driver.
    /// </summary>
    internal static class DeviceSettings
    {
        const string DriverId = "ASCOM.FenmeZo.Focuser", ComPortName = "COM Port", TraceName = "Trace Level";
        static string comPort = "";

        public static string ComPort
        {
            get { return comPort; }
            set
            {
                comPort = value;
                using (Profile profile = new Profile { DeviceType = "Focuser" }) profile.WriteValue(DriverId, ComPortName, value);
            }
        }

        public static void ReadComPort()
        {
            using (Profile profile = new Profile { DeviceType = "Focuser" }) comPort = profile.GetValue(DriverId, ComPortName, "", "");
        }

        public static bool ReadTraceState(string deviceType, string progId)
        {
            using (Profile profile = new Profile { DeviceType = deviceType }) return bool.Parse(profile.GetValue(progId, TraceName, "", "false"));
        }

        public static void WriteTraceState(string deviceType, string progId, bool enabled)
        {
            using (Profile profile = new Profile { DeviceType = deviceType }) profile.WriteValue(progId, TraceName, enabled.ToString());
        }
    }
}
