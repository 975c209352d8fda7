// Stand-in for the ASCOM Platform attributes (namespace ASCOM) that the drivers put on their classes.
using System;

namespace ASCOM
{
    /// <summary>The name under which a local server shows the driver class that it serves.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class ServedClassNameAttribute : Attribute
    {
        public ServedClassNameAttribute(string servedClassName) { DisplayName = servedClassName; }
        public string DisplayName { get; }
    }

    /// <summary>Names the driver (ProgId) whose Profile holds a settings class's values, for ASCOM.SettingsProvider.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public sealed class DeviceIdAttribute : Attribute
    {
        public DeviceIdAttribute(string deviceId) { DeviceId = deviceId; DeviceName = deviceId; }
        public string DeviceId { get; }
        public string DeviceName { get; set; }
    }
}

// Namespaces that some drivers import without using a type from them; a namespace exists only through a type in it.
namespace ASCOM.Exceptions { internal static class NamespaceMarker { } }
namespace ASCOM.Attributes { internal static class NamespaceMarker { } }
