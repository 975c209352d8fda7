// Stand-in for ASCOM.SettingsProvider (ASCOM Platform): keeps the values of a Properties.Settings class
// that names it in [SettingsProvider] in the Profile, under the driver named by the class's
// [DeviceId("ASCOM.X.Focuser", ...)] attribute (device type = last part of that id). A class without
// the attribute uses its own full name as the driver id. Values are stored as their serialized text.
using System;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.Reflection;

namespace ASCOM
{
    public class SettingsProvider : System.Configuration.SettingsProvider
    {
        public override string ApplicationName { get; set; } = "ASCOM";

        public override void Initialize(string name, NameValueCollection config) =>
            base.Initialize(string.IsNullOrEmpty(name) ? "ASCOM.SettingsProvider" : name, config);

        // The Profile and driver id for the settings class named in the context.
        static Utilities.Profile Open(SettingsContext context, out string driverId)
        {
            string group = context["GroupName"] as string ?? "";
            Type type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(group, false)).FirstOrDefault(t => t != null);
            driverId = type?.GetCustomAttribute<DeviceIdAttribute>()?.DeviceId ?? group;
            return new Utilities.Profile { DeviceType = driverId.Substring(driverId.LastIndexOf('.') + 1) };
        }

        public override SettingsPropertyValueCollection GetPropertyValues(SettingsContext context, SettingsPropertyCollection collection)
        {
            var values = new SettingsPropertyValueCollection();
            Utilities.Profile profile = Open(context, out string driverId);
            foreach (SettingsProperty property in collection)
            {
                var value = new SettingsPropertyValue(property);
                string stored = profile.GetValue(driverId, property.Name, "", null);
                if (stored != null) value.SerializedValue = stored;
                value.IsDirty = false;
                values.Add(value);
            }
            return values;
        }

        public override void SetPropertyValues(SettingsContext context, SettingsPropertyValueCollection collection)
        {
            Utilities.Profile profile = Open(context, out string driverId);
            foreach (SettingsPropertyValue value in collection)
                profile.WriteValue(driverId, value.Name, Convert.ToString(value.SerializedValue, System.Globalization.CultureInfo.InvariantCulture));
        }
    }
}
