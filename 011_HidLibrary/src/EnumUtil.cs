/*
 * Splits the devices returned by Toupcam.EnumV2 by model flag bits into cameras (FLAG_FILTERWHEEL
 * clear), filter wheels (FLAG_FILTERWHEEL set) and AAF devices (FLAG_AAF set). Each call
 * enumerates again, and the flags are tested independently, so an AAF device without the filter
 * wheel flag also appears among cameras.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

internal static class EnumUtil
{
    public static Toupcam.DeviceV2[] EnumCamera()
    {
        Toupcam.DeviceV2[] arr = Toupcam.EnumV2();
        // An empty enumeration is returned as is, without building a list.
        if (arr.Length == 0)
            return arr;
        List<Toupcam.DeviceV2> list = new List<Toupcam.DeviceV2>();
        for (int i = 0; i < arr.Length; i++)
        {
            if ((arr[i].model.flag & Toupcam.FLAG_FILTERWHEEL) == 0)
                list.Add(arr[i]);
        }
        return list.ToArray();
    }

    public static Toupcam.DeviceV2[] EnumFilterWheel()
    {
        Toupcam.DeviceV2[] arr = Toupcam.EnumV2();
        if (arr.Length == 0)
            return arr;
        List<Toupcam.DeviceV2> list = new List<Toupcam.DeviceV2>();
        for (int i = 0; i < arr.Length; i++)
        {
            if ((arr[i].model.flag & Toupcam.FLAG_FILTERWHEEL) != 0)
                list.Add(arr[i]);
        }
        return list.ToArray();
    }

    /// <summary>
    /// The AAF focusers among the devices found.
    /// </summary>
    public static Toupcam.DeviceV2[] EnumAAF()
    {
        List<Toupcam.DeviceV2> list = new List<Toupcam.DeviceV2>();
        foreach (Toupcam.DeviceV2 dev in Toupcam.EnumV2())
        {
            if ((dev.model.flag & Toupcam.FLAG_AAF) != 0)
                list.Add(dev);
        }
        return list.ToArray();
    }
}
