/*
 * Holds one user-scoped string setting, DriverId, in the .NET ApplicationSettingsBase store, with
 * the empty string as its default. Callers reach it through the single shared Default instance.
 */
namespace ASCOM.Rotarion.Properties
{
    /// <summary>
    /// The program's user settings: the ProgId of the driver that setup last chose.
    /// </summary>
    internal sealed class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        /// <summary>
        /// Synchronized wraps the instance so that reads and writes from several threads go through
        /// a lock.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DriverId
        {
            get
            {
                return ((string)(this["DriverId"]));
            }
            set
            {
                this["DriverId"] = value;
            }
        }
    }
}
