/*
 * Keeps the driver's user settings, a single communication port name, behind one shared instance
 * whose loading and saving go through the SettingsProvider named in its attributes.
 */
namespace ASCOM.Pulsar2.Properties {
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    [global::System.Configuration.SettingsProviderAttribute(typeof(SettingsProvider))]
    [ASCOM.DeviceIdAttribute("ASCOM.Pulsar2.Telescope", DeviceName = "Pulsar2 Telescope")]
    sealed class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        /// <summary>
        /// Synchronized wraps the instance so reads and writes through Default are serialized
        /// across threads, and every caller shares this one object.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.DefaultSettingValueAttribute("COM1")]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public string CommPort {
            get {
                // Values go through the base indexer keyed by the property name; when nothing has
                // been stored, the attribute's default "COM1" comes back.
                return ((string)(this["CommPort"]));
            }
            set {
                this["CommPort"] = value;
            }
        }
    }
}
