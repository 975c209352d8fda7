// Stand-in for FTDI's managed D2XX wrapper (FTD2XX_NET): the members that 090's MG2API calls to find its guider by
// the device description and learn its COM port. The D2XX driver is Windows-only and isn't on this machine, so no
// FTDI device is attached: the count is 0, and opening a device by serial number finds none.
namespace FTD2XX_NET
{
    public class FTDI
    {
        public enum FT_STATUS
        {
            FT_OK,
            FT_INVALID_HANDLE,
            FT_DEVICE_NOT_FOUND,
        }

        public enum FT_DEVICE
        {
            FT_DEVICE_UNKNOWN,
        }

        /// <summary>One attached device as the driver lists it.</summary>
        public class FT_DEVICE_INFO_NODE
        {
            public uint Flags;
            public FT_DEVICE Type;
            public uint ID;
            public uint LocId;
            public string SerialNumber;
            public string Description;
        }

        /// <summary>How many FTDI devices are attached: none here.</summary>
        public FT_STATUS GetNumberOfDevices(ref uint devcount)
        {
            devcount = 0;
            return FT_STATUS.FT_OK;
        }

        /// <summary>Fills the list with the attached devices (none here).</summary>
        public FT_STATUS GetDeviceList(FT_DEVICE_INFO_NODE[] devicelist)
        {
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS OpenBySerialNumber(string serialnumber)
        {
            return FT_STATUS.FT_DEVICE_NOT_FOUND;
        }

        /// <summary>The COM port of the opened device: none is open.</summary>
        public FT_STATUS GetCOMPort(out string ComPortName)
        {
            ComPortName = "";
            return FT_STATUS.FT_INVALID_HANDLE;
        }

        public FT_STATUS Close()
        {
            return FT_STATUS.FT_OK;
        }
    }
}
