/*
 * Pairs a camera's numeric and text serial numbers with its DLCam object.
 */
using DLAPIWrapperLib;
using System;


namespace ASCOM.PriraDex
{
    public class CameraConnectionDetails
    {
        public uint serialNumber { get; set; }
        public String serialString { get; set; } = "";
        public DLCam camera { get; set; }

        public CameraConnectionDetails()
        {
        }

        public override string ToString()
        {
            // Yields the text serial, which is empty unless assigned.
            return serialString;
        }
    }
}
