namespace ASCOM.ArcoEsatto.Properties {
    
    // The settings that SharedResources reads and MultiTab edits and binds: the trace and dark-mode switches
    // and the port of each device. Every change is saved at once by MultiTab.
    internal sealed partial class Settings {
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool trace {
            get { return ((bool)(this["trace"])); }
            set { this["trace"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool drkmd {
            get { return ((bool)(this["drkmd"])); }
            set { this["drkmd"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string COMport {
            get { return ((string)(this["COMport"])); }
            set { this["COMport"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string COMportSecondary {
            get { return ((string)(this["COMportSecondary"])); }
            set { this["COMportSecondary"] = value; }
        }
    }
}
