// The local server's settings that the control pad reads and writes: the position saved after the last move.
namespace ASCOM.LocalServer.Servers.Properties {

    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {

        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default {
            get {
                return defaultInstance;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public long LastPos {
            get {
                return ((long)(this["LastPos"]));
            }
            set {
                this["LastPos"] = value;
            }
        }
    }
}
