// Stand-in for the ASCOM Platform 5 helper library (namespace ASCOM.Helper, "DriverHelper" COM objects):
// the same Profile, Util and Serial as ASCOM.Utilities, under their old names. Only what the project's files use.
namespace ASCOM.Helper
{
    public class Profile : Utilities.Profile
    {
        /// <summary>Old name of DeviceType.</summary>
        public string DeviceTypeV { get => DeviceType; set => DeviceType = value; }
    }

    public class ProfileClass : Profile { }

    public class Util : Utilities.Util { }

    public class UtilClass : Util { }

    public enum PortSpeed
    {
        ps300 = 300, ps1200 = 1200, ps2400 = 2400, ps4800 = 4800, ps9600 = 9600, ps14400 = 14400, ps19200 = 19200,
        ps28800 = 28800, ps38400 = 38400, ps57600 = 57600, ps115200 = 115200
    }

    public class Serial : Utilities.Serial
    {
        public new PortSpeed Speed { get => (PortSpeed)base.Speed; set => base.Speed = (Utilities.SerialSpeed)value; }
    }
}
