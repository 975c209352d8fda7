// The two structures that GARVAVO.cs embeds (tSensorCfg.sMaxResolution, tDeviceCfg.sIspCapacity) but does not
// define. Nothing in the project reads a field of either, and their native layout is given nowhere in it, so they
// are declared without fields: the types compile, and a caller that marshals tSensorCfg or tDeviceCfg from the
// camera library must first give them the library's layout.
using System.Runtime.InteropServices;

namespace GARVAVO
{
    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkImageResolution
    {
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct tSdkIspCapacity
    {
    }
}
