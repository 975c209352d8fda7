namespace ASCOM.MelreLia.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string CameraName {
            get { return ((string)(this["CameraName"])); }
            set { this["CameraName"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int SelectedCameraID {
            get { return ((int)(this["SelectedCameraID"])); }
            set { this["SelectedCameraID"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SN {
            get { return ((string)(this["SN"])); }
            set { this["SN"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int Gain {
            get { return ((int)(this["Gain"])); }
            set { this["Gain"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int Offset {
            get { return ((int)(this["Offset"])); }
            set { this["Offset"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("80")]
        public int USBBandwidth {
            get { return ((int)(this["USBBandwidth"])); }
            set { this["USBBandwidth"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public int ImageFormat {
            get { return ((int)(this["ImageFormat"])); }
            set { this["ImageFormat"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int SensorModeIndex {
            get { return ((int)(this["SensorModeIndex"])); }
            set { this["SensorModeIndex"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("70")]
        public int FanPower {
            get { return ((int)(this["FanPower"])); }
            set { this["FanPower"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("10")]
        public int HeaterPower {
            get { return ((int)(this["HeaterPower"])); }
            set { this["HeaterPower"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool PixelsBinSum {
            get { return ((bool)(this["PixelsBinSum"])); }
            set { this["PixelsBinSum"] = value; }
        }
    }
}
