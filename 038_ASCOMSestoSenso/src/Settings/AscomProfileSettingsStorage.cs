/*
 * Stores the driver settings as strings in the ASCOM profile, under one profile ID and device
 * type, and reads them back into a DriverSettings object. ReadSettings and WriteSettings each open
 * a Profile and set its DeviceType. They then call four helpers in the same order: general, COM
 * port, stepper and temperature. Every read goes through ReadValue, which passes the built-in
 * default as the fallback string and converts the result to the target type. Each key has its own
 * try/catch, so a bad value for one key falls back to that key's default without stopping the
 * other reads. Enum values are stored as their integer form.
 */
using ASCOM.Utilities;
using System;
using System.Linq;

namespace ASCOM.SestoSenso.Settings
{
    class AscomProfileSettingsStorage : ISettingsStorage
    {
        #region private fields

        /// <summary>
        /// A freshly built DriverSettings, shared by all instances, that is used only as the source
        /// of fallback values during reads.
        /// </summary>
        private static DriverSettings defaultSettings = new DriverSettings();

        /// <summary>
        /// Profile value names under the profile ID. A value round-trips only if the read and the
        /// write use the same name.
        /// </summary>
        private static readonly string tracingKeyName = "Tracing";
        private static readonly string comPortKeyName = "COMPort";
        private static readonly string comParityKeyName = "ComParity";
        private static readonly string comStopBitsKeyName = "ComStopBits";
        private static readonly string comSpeedKeyName = "ComSpeed";
        private static readonly string comTimeoutKeyName = "ComTimeout";
        
        private static readonly string stepperMaxKeyName = "StepperMax";
        private static readonly string stepperBacklashKeyName = "StepperBacklash";
        private static readonly string stepperReversedKeyName = "StepperReversed";
        private static readonly string stepperLockKeyName = "StepperLock";

        private static readonly string tempCompAvailableKeyName = "TempCompAvailable";
        private static readonly string tempCompParameterKeyName = "TempCompParameter";
        private static readonly string tempCompHysteresisKeyName = "TempCompHysteresis";
        private static readonly string tempCompReverseKeyName = "TempCompReverse";
        private static readonly string tempCompCheckIntervalKeyName = "TempCompCheckInterval";

        /// <summary>
        /// The profile ID is the first argument of every GetValue and WriteValue call. The device
        /// type is assigned to Profile.DeviceType before any access.
        /// </summary>
        private string profileID;
        private string deviceType;

        #endregion

        /// <summary>
        /// Being private, this constructor keeps an instance from being created without a profile
        /// ID and device type.
        /// </summary>
        private AscomProfileSettingsStorage()
        {
        }

        public AscomProfileSettingsStorage(string profile, string type)
        {
            profileID = profile;
            deviceType = type;
        }

        /// <summary>
        /// Gets the string stored under profileID/name with an empty sub-key, using
        /// defValue.ToString() when no value is present, then converts it with Convert.ChangeType.
        /// For example, a bool default of false becomes "False" and converts back to false. A
        /// stored "abc" read as int throws a FormatException, which the calling helper catches.
        /// </summary>
        private T ReadValue<T>(Profile profile, string name, T defValue)
        {
            return (T)Convert.ChangeType(profile.GetValue(profileID, name, string.Empty, defValue.ToString()), typeof(T));
        }

        public DriverSettings ReadSettings()
        {
            // Starting from a new DriverSettings means every field already holds its constructor
            // default before any key is read.
            DriverSettings settings = new DriverSettings();
            using (var p = new Profile())
            {
                // DeviceType has to be set before the first GetValue, because it selects the
                // device category that the profile ID is looked up in.
                p.DeviceType = deviceType;
                ReadGeneralSettings(p, settings);
                ReadComPortSettings(p, settings);
                ReadStepperSettings(p, settings);
                ReadTemperatureSettings(p, settings);
            }
            return settings;
        }

        private void ReadTemperatureSettings(Profile profile, DriverSettings settings)
        {
            try
            {
                // Each temperature value follows the same pattern: read the value, and on any
                // exception keep the default for that field only.
                settings.TemperatureCompensationSettings.Available = ReadValue<bool>(profile, tempCompAvailableKeyName, defaultSettings.TemperatureCompensationSettings.Available);
            }
            catch (Exception)
            {
                settings.TemperatureCompensationSettings.Available = defaultSettings.TemperatureCompensationSettings.Available;
            }

            try
            {
                settings.TemperatureCompensationSettings.Parameter = ReadValue<int>(profile, tempCompParameterKeyName, defaultSettings.TemperatureCompensationSettings.Parameter);
            }
            catch (Exception)
            {
                settings.TemperatureCompensationSettings.Parameter = defaultSettings.TemperatureCompensationSettings.Parameter;
            }

            try
            {
                // Hysteresis is read as decimal, matching the decimal.ToString() text that
                // WriteTemperatureSettings stores.
                settings.TemperatureCompensationSettings.Hysteresis = ReadValue<decimal>(profile, tempCompHysteresisKeyName, defaultSettings.TemperatureCompensationSettings.Hysteresis);
            }
            catch (Exception)
            {
                settings.TemperatureCompensationSettings.Hysteresis = defaultSettings.TemperatureCompensationSettings.Hysteresis;
            }

            try
            {
                settings.TemperatureCompensationSettings.Reverse = ReadValue<bool>(profile, tempCompReverseKeyName, defaultSettings.TemperatureCompensationSettings.Reverse);
            }
            catch (Exception)
            {
                settings.TemperatureCompensationSettings.Reverse = defaultSettings.TemperatureCompensationSettings.Reverse;
            }

            try
            {
                settings.TemperatureCompensationSettings.CheckInterval = ReadValue<int>(profile, tempCompCheckIntervalKeyName, defaultSettings.TemperatureCompensationSettings.CheckInterval);
            }
            catch (Exception)
            {
                settings.TemperatureCompensationSettings.CheckInterval = defaultSettings.TemperatureCompensationSettings.CheckInterval;
            }
        }

        private void ReadStepperSettings(Profile profile, DriverSettings settings)
        {
            try
            {
                // The modulo by MaxFocuserRange + 1 keeps a non-negative stored value within
                // 0..MaxFocuserRange. If the range were 1000, a stored 1005 would load as 4, and a
                // stored 1000 would stay 1000. A negative value keeps its sign, because C# %
                // follows the sign of the dividend.
                settings.StepperSettings.MaxPosition = ReadValue<int>(profile, stepperMaxKeyName, defaultSettings.StepperSettings.MaxPosition) % (Constants.MaxFocuserRange + 1);
            }
            catch (Exception)
            {
                settings.StepperSettings.MaxPosition = defaultSettings.StepperSettings.MaxPosition;
            }

            try
            {
                settings.StepperSettings.Backlash = ReadValue<int>(profile, stepperBacklashKeyName, defaultSettings.StepperSettings.Backlash);
            }
            catch (Exception)
            {
                settings.StepperSettings.Backlash = defaultSettings.StepperSettings.Backlash;
            }

            // Reverse is not read from the profile, so it is always false after ReadSettings.
            // WriteStepperSettings does not store it either.
            settings.StepperSettings.Reverse = false;

            try
            {
                settings.StepperSettings.Lock = ReadValue<bool>(profile, stepperLockKeyName, defaultSettings.StepperSettings.Lock);
            }
            catch (Exception)
            {
                settings.StepperSettings.Lock = defaultSettings.StepperSettings.Lock;
            }
        }

        private void ReadGeneralSettings(Profile profile, DriverSettings settings)
        {
            try
            {
                // Tracing is the only general setting. It falls back to false, the constructor
                // default.
                settings.TracingEnabled = ReadValue<bool>(profile, tracingKeyName, defaultSettings.TracingEnabled);
            }
            catch (Exception)
            {
                settings.TracingEnabled = defaultSettings.TracingEnabled;
            }
        }

        private void ReadComPortSettings(Profile profile, DriverSettings settings)
        {
            try
            {
                // The port name is kept as plain text, so ChangeType to string returns the stored
                // text unchanged.
                settings.CommunicationSettings.PortName = ReadValue<string>(profile, comPortKeyName, defaultSettings.CommunicationSettings.PortName);
            }
            catch (Exception)
            {
                settings.CommunicationSettings.PortName = defaultSettings.CommunicationSettings.PortName;
            }

            try
            {
                // The enums are stored as integers and cast back. The cast does not check the
                // value, so any integer becomes a SerialSpeed even when it matches no named
                // member. Parity and StopBits below work the same way.
                settings.CommunicationSettings.Speed = (SerialSpeed)ReadValue<int>(profile, comSpeedKeyName, (int)defaultSettings.CommunicationSettings.Speed);
            }
            catch (Exception)
            {
                settings.CommunicationSettings.Speed = defaultSettings.CommunicationSettings.Speed;
            }

            try
            {
                settings.CommunicationSettings.Parity = (SerialParity)ReadValue<int>(profile, comParityKeyName, (int)defaultSettings.CommunicationSettings.Parity);
            }
            catch (Exception)
            {
                settings.CommunicationSettings.Parity = defaultSettings.CommunicationSettings.Parity;
            }

            try
            {
                settings.CommunicationSettings.StopBits = (SerialStopBits)ReadValue<int>(profile, comStopBitsKeyName, (int)defaultSettings.CommunicationSettings.StopBits);
            }
            catch (Exception)
            {
                settings.CommunicationSettings.StopBits = defaultSettings.CommunicationSettings.StopBits;
            }

            try
            {
                // Timeout is stored as a plain integer with no range check.
                settings.CommunicationSettings.Timeout = ReadValue<int>(profile, comTimeoutKeyName, defaultSettings.CommunicationSettings.Timeout);
            }
            catch (Exception)
            {
                settings.CommunicationSettings.Timeout = defaultSettings.CommunicationSettings.Timeout;
            }
        }

        /// <summary>
        /// Mirrors ReadSettings: one Profile, the same DeviceType and the same group order. Each
        /// value is written as a string under profileID.
        /// </summary>
        public void WriteSettings(DriverSettings driverSettings)
        {
            using (var p = new Profile())
            {
                p.DeviceType = deviceType;
                WriteGeneralSettings(p, driverSettings);
                WriteComPortSettings(p, driverSettings);
                WriteStepperSettings(p, driverSettings);
                WriteTemperatureSettings(p, driverSettings);
            }
        }

        private void WriteTemperatureSettings(Profile profile, DriverSettings settings)
        {
            // bool.ToString() gives "True" or "False", which Convert.ChangeType parses back in
            // ReadTemperatureSettings.
            profile.WriteValue(profileID, tempCompAvailableKeyName, settings.TemperatureCompensationSettings.Available.ToString());
            profile.WriteValue(profileID, tempCompParameterKeyName, settings.TemperatureCompensationSettings.Parameter.ToString());
            profile.WriteValue(profileID, tempCompHysteresisKeyName, settings.TemperatureCompensationSettings.Hysteresis.ToString());
            profile.WriteValue(profileID, tempCompReverseKeyName, settings.TemperatureCompensationSettings.Reverse.ToString());
            profile.WriteValue(profileID, tempCompCheckIntervalKeyName, settings.TemperatureCompensationSettings.CheckInterval.ToString());
        }

        private void WriteStepperSettings(Profile profile, DriverSettings settings)
        {
            // MaxPosition is written exactly as held. The modulo limit is applied only when
            // loading.
            profile.WriteValue(profileID, stepperMaxKeyName, settings.StepperSettings.MaxPosition.ToString());
            profile.WriteValue(profileID, stepperBacklashKeyName, settings.StepperSettings.Backlash.ToString());
            profile.WriteValue(profileID, stepperLockKeyName, settings.StepperSettings.Lock.ToString());
        }

        private void WriteGeneralSettings(Profile profile, DriverSettings settings)
        {
            profile.WriteValue(profileID, tracingKeyName, settings.TracingEnabled.ToString());
        }

        private void WriteComPortSettings(Profile profile, DriverSettings settings)
        {
            // The port name is written directly. The enums are cast to int so that
            // ReadComPortSettings can parse them with ReadValue<int>.
            profile.WriteValue(profileID, comPortKeyName, settings.CommunicationSettings.PortName);
            profile.WriteValue(profileID, comSpeedKeyName, ((int)settings.CommunicationSettings.Speed).ToString());
            profile.WriteValue(profileID, comParityKeyName, ((int)settings.CommunicationSettings.Parity).ToString());
            profile.WriteValue(profileID, comStopBitsKeyName, ((int)settings.CommunicationSettings.StopBits).ToString());
            profile.WriteValue(profileID, comTimeoutKeyName, settings.CommunicationSettings.Timeout.ToString());
        }
    }
}
