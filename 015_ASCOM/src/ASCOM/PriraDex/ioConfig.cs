/*
 * Camera settings persist in an ASCOM profile as strings, so separate driver instances can share
 * them. PersistedValue holds a profile key, a current string value and a string default, and
 * converts implicitly to int, double, bool or string by parsing, falling back to the default when
 * parsing fails. PersistedValues keeps two maps: global entries stored without a subkey, and
 * per-camera entries stored under a subkey equal to the active camera string. Typed properties
 * read and write through these maps, and Save and Load walk them against a fresh Profile. Globals
 * are handled first, so the per-camera entries use the serial string that was just loaded.
 */
using ASCOM;
using ASCOM.Utilities;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ASCOM.PriraDex
{
    /// <summary>
    /// Allow state values to persist between Conform, ASCOM, and Internal driver instances.
    /// By storing the values in the profile we can close and open those instances as needed 
    /// without losing connection or resetting values.
    /// </summary>
    public class PersistedValue
    {
        /// <summary>
        /// All three are kept as strings whatever the constructor type; value starts equal to dflt
        /// until Set or Load replaces it.
        /// </summary>
        private string key, value, dflt;
        public PersistedValue(string key, string dflt = "")
        {
            this.key = key;
            this.dflt = dflt;
            this.value = dflt;
        }
        /// <summary>
        /// bool.ToString yields "True" or "False", which bool.TryParse in the bool conversion reads
        /// back.
        /// </summary>
        public PersistedValue(string key, bool dflt = false)
        {
            this.key = key;
            this.dflt = dflt.ToString();
            this.value = dflt.ToString();
        }
        public PersistedValue(string key, int dflt = 0)
        {
            this.key = key;
            this.dflt = dflt.ToString();
            this.value = dflt.ToString();
        }
        public PersistedValue(string key, double dflt = 0.0)
        {
            this.key = key;
            this.dflt = dflt.ToString();
            this.value = dflt.ToString();
        }

        public static implicit operator int(PersistedValue pv)
        {
            int value;
            // The default is parsed as well, and an unparseable default becomes 0. For example,
            // value "abc" with dflt "255" returns 255, and value "12" returns 12.
            int dflt = int.TryParse(pv.dflt, out dflt) ? dflt : 0;
            if (!int.TryParse(pv.value, out value))
                return dflt;
            return value;
        }

        public static implicit operator double(PersistedValue pv)
        {
            double value;
            double dflt = double.TryParse(pv.dflt, out dflt) ? dflt : 0.0;
            if (!double.TryParse(pv.value, out value))
                return dflt;
            return value;
        }

        /// <summary>
        /// bool.TryParse accepts only "true" or "false" in any letter case, so a stored "1" or
        /// "yes" yields the default instead.
        /// </summary>
        public static implicit operator bool(PersistedValue pv)
        {
            bool value;
            bool dflt = bool.TryParse(pv.dflt, out dflt) ? dflt : false;
            if (!bool.TryParse(pv.value, out value))
                return dflt;
            return value;
        }

        /// <summary>
        /// Unlike the numeric conversions, this returns the raw stored text with no fallback to the
        /// default.
        /// </summary>
        public static implicit operator string(PersistedValue pv) { return pv.value; }

        public void Set(int value) { this.value = value.ToString(); }
        public void Set(double value) { this.value = value.ToString(); }
        public void Set(bool value) { this.value = value.ToString(); }
        public void Set(string value) { this.value = value; }

        /// <summary>
        /// The serial is passed to WriteValue as the subkey; global entries use the empty default
        /// and land directly under the driver's key.
        /// </summary>
        public void Save(ref ASCOM.Utilities.Profile driverProfile, string serial = "")
        {
            driverProfile.WriteValue(CameraExt.driverID, key, value.ToString(), serial);
        }

        public void Load(ref ASCOM.Utilities.Profile driverProfile, string serial = "")
        {
            // GetValue returns dflt when the key is absent, so an unsaved setting reverts to its
            // constructor default.
            value = driverProfile.GetValue(CameraExt.driverID, key, serial, dflt);
        }
    };

    public class PersistedValues
    {
        /// <summary>
        /// Per-camera settings, each keyed by the same string it writes to the profile. Static
        /// fields are initialised before any instance is built, so these key names are set when
        /// this initializer runs. The defaults here apply whenever the profile lacks an entry.
        /// </summary>
        private Dictionary<string, PersistedValue> values = new Dictionary<string, PersistedValue>
        {
            { profileUseExtSensor, new PersistedValue(profileUseExtSensor, false) },
            { profileUseOverscanKey, new PersistedValue(profileUseOverscanKey, false) },
            { profileUseExtTrigKey, new PersistedValue(profileUseExtTrigKey, false) },
            { profileUseOnChipBinKey, new PersistedValue(profileUseOnChipBinKey, true) },
            { profileUseDefogKey, new PersistedValue(profileUseDefogKey, false) },
            { profileUseStatusLEDKey, new PersistedValue(profileUseStatusLEDKey, true) },
            { profileUseAutoFanKey, new PersistedValue(profileUseAutoFanKey, true) },
            { profileFanSpeedKey, new PersistedValue(profileFanSpeedKey, 255)},
            { profileSubExpKey, new PersistedValue(profileSubExpKey, 15) },
            { profileUseRBIKey, new PersistedValue(profileUseRBIKey, false) },
            { profileRBIDurationKey, new PersistedValue(profileRBIDurationKey, 4000) },
            { profileRBIFlushesKey, new PersistedValue(profileRBIFlushesKey, 3) },
            { profileDefaultROModeKey, new PersistedValue(profileDefaultROModeKey, 0) },
            { profileUseFWAsShutter, new PersistedValue(profileUseFWAsShutter, false) },
            { profileGainAdjustmentHi, new PersistedValue(profileGainAdjustmentHi, -1) },
            { profileGainAdjustmentLo, new PersistedValue(profileGainAdjustmentLo, -1) },
        };
        /// <summary>
        /// Shared by all cameras and stored without a subkey. The active camera string held here
        /// becomes the subkey for every entry in values.
        /// </summary>
        private Dictionary<string, PersistedValue> globalValues = new Dictionary<string, PersistedValue>
        {
            { profileActiveCameraSN, new PersistedValue(profileActiveCameraSN, "") },
            { profileActiveCameraIdx, new PersistedValue(profileActiveCameraIdx, 0) },
        };
        /// <summary>
        /// These strings are the names written to the profile. Renaming one makes existing profiles
        /// miss it, so that setting falls back to its default.
        /// </summary>
        internal static string profileActiveCameraIdx = "Connection::CameraSerial";
        internal static string profileActiveCameraSN = "Connection::CameraString";
        internal static string profileUseExtSensor = "ExtSensor::Use"; // Camera ExtSensor Enabled
        internal static string profileUseRBIKey = "RBI::Use"; // Camera RBI Enabled
        internal static string profileUseExtTrigKey = "ExtTrig::Use";
        internal static string profileUseOverscanKey = "UseOverscan";
        internal static string profileUseOnChipBinKey = "UseOnChipBin";
        internal static string profileRBIDurationKey = "RBI::Duration";
        internal static string profileRBIFlushesKey = "RBI::flushes";
        internal static string profileUseDefogKey = "Defog::Use";
        internal static string profileUseStatusLEDKey = "LED::Use";
        internal static string profileUseAutoFanKey = "Fan::UseAuto";
        internal static string profileFanSpeedKey = "Fan::Speed";
        internal static string profileSubExpKey = "StackPro::SubExp";
        internal static string profileDefaultROModeKey = "ReadoutModeDefault";
        internal static string profileUseFWAsShutter = "FW::UseAsShutter";
        internal static string profileGainAdjustmentHi = "Sensor::GainAdjustmentHi";
        internal static string profileGainAdjustmentLo = "Sensor::GainAdjustmentLo";

        /// <summary>
        /// Assigned to Profile.DeviceType in Save and Load before any read or write, so the same
        /// profile section is used for both.
        /// </summary>
        public string deviceType { get; set; } = "Camera";

        // accessors calling map to values and globals maps
        public string serialNumber { get { return globalValues[profileActiveCameraSN]; } set { globalValues[profileActiveCameraSN].Set(value); } }
        /// <summary>
        /// Each getter relies on an implicit conversion of PersistedValue to the property's type,
        /// so a bad stored value yields the entry's default rather than an exception.
        /// </summary>
        public int serialIndex { get { return globalValues[profileActiveCameraIdx]; } set { globalValues[profileActiveCameraIdx].Set(value); } }
        public bool useExtSensor { get { return values[profileUseExtSensor]; } set { values[profileUseExtSensor].Set(value); } }
        public bool useFWAsShutter { get { return values[profileUseFWAsShutter]; } set { values[profileUseFWAsShutter].Set(value); } }
        public bool useOverscan { get { return values[profileUseOverscanKey]; } set { values[profileUseOverscanKey].Set(value); } }
        public bool useExtTrigger { get { return values[profileUseExtTrigKey]; } set { values[profileUseExtTrigKey].Set(value); } }
        public bool useOnChipBin { get { return values[profileUseOnChipBinKey]; } set { values[profileUseOnChipBinKey].Set(value); } }
        public bool useDefog { get { return values[profileUseDefogKey]; } set { values[profileUseDefogKey].Set(value); } }
        public bool useStatusLED { get { return values[profileUseStatusLEDKey]; } set { values[profileUseStatusLEDKey].Set(value); } }
        public bool useAutoFanSpeed { get { return values[profileUseAutoFanKey]; } set { values[profileUseAutoFanKey].Set(value); } }
        /// <summary>
        /// Defaults to 255 when the profile has no value.
        /// </summary>
        public int fanSpeed { get { return values[profileFanSpeedKey]; } set { values[profileFanSpeedKey].Set(value); } }
        public int subExpLength { get { return values[profileSubExpKey]; } set { values[profileSubExpKey].Set(value); } }
        public bool rbiEnabled { get { return values[profileUseRBIKey]; } set { values[profileUseRBIKey].Set(value); } }
        public int rbiDuration { get { return values[profileRBIDurationKey]; } set { values[profileRBIDurationKey].Set(value); } }
        public int rbiFlushes { get { return values[profileRBIFlushesKey]; } set { values[profileRBIFlushesKey].Set(value); } }
        public int defaultReadoutMode { get { return values[profileDefaultROModeKey]; } set { values[profileDefaultROModeKey].Set(value); } }
        /// <summary>
        /// Both gain adjustments default to -1 when nothing is stored.
        /// </summary>
        public int gainAdjustmentHi { get { return values[profileGainAdjustmentHi]; } set { values[profileGainAdjustmentHi].Set(value); } }
        public int gainAdjustmentLo { get { return values[profileGainAdjustmentLo]; } set { values[profileGainAdjustmentLo].Set(value); } }

        /// <summary>
        /// Writes every global entry without a subkey, then every per-camera entry under the
        /// current serialNumber text.
        /// </summary>
        public void Save()
        {
            var profile = new ASCOM.Utilities.Profile();
            profile.DeviceType = deviceType;
            foreach (var val in globalValues) val.Value.Save(ref profile);
            // The dictionary entry converts to string implicitly, giving the raw active camera
            // string as the subkey.
            foreach (var val in values) val.Value.Save(ref profile, globalValues[profileActiveCameraSN]);
        }
        /// <summary>
        /// With loadGlobals false, the per-camera values are read under whatever serial string is
        /// already in memory, from an earlier load or a set of serialNumber.
        /// </summary>
        public void Load(bool loadGlobals = false)
        {
            var profile = new ASCOM.Utilities.Profile();
            profile.DeviceType = deviceType;
            if (loadGlobals)
                foreach (var val in globalValues) val.Value.Load(ref profile);
            // Each entry is read under the current camera subkey and is replaced by its default
            // where that camera has no stored value.
            foreach (var val in values) val.Value.Load(ref profile, globalValues[profileActiveCameraSN]);
        }
    }
}
