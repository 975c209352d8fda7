namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// The camera library's types that the driver and its setup dialog use.
    /// </summary>
    public static class StructModel
    {
        /// <summary>
        /// The camera controls, asked for by IsNORRETIAControlAvailable and read and written by
        /// Get/SetNORRETIAParam. CAM_ entries only tell what the camera can do.
        /// </summary>
        public enum CONTROL_ID
        {
            CONTROL_GAIN,
            CONTROL_OFFSET,
            CONTROL_EXPOSURE,
            CONTROL_SPEED,
            CONTROL_USBTRAFFIC,
            CONTROL_TRANSFERBIT,
            CONTROL_CURTEMP,
            CONTROL_CURPWM,
            CONTROL_MANULPWM,
            CONTROL_COOLER,
            CONTROL_ST4PORT,
            CONTROL_CFWPORT,
            CONTROL_ROWNOISERE,
            CAM_BIN1X1MODE,
            CAM_BIN2X2MODE,
            CAM_BIN3X3MODE,
            CAM_BIN4X4MODE,
            CAM_16BITS,
            CAM_IS_COLOR,
            CAM_MECHANICALSHUTTER,
            CAM_CALIBRATEFPN_INTERFACE,
            CAM_IGNOREOVERSCAN_INTERFACE,
            CAM_RENLATOR_GUIDE_MODE,
            DDR_BUFFER_CAPACITY,
            DDR_BUFFER_READ_THRESHOLD
        }
    }
}
