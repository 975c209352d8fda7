// Stand-in for HidLibrary, continued: the types that the IHidDevice interface of 011_HidLibrary names. Nothing calls
// a member of them, so they have none.
namespace HidLibrary
{
    public class HidReport { }

    public class HidDeviceCapabilities { }

    public class HidDeviceAttributes { }
}
