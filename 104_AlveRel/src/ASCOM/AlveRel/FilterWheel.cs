/*
 * Declares two COM-visible filter wheel driver classes that differ only in device index, driver ID
 * and description. Each passes these to the FilterWheel base constructor and, during COM
 * registration or unregistration, records or removes itself as an ASCOM "FilterWheel" driver
 * through DllUtil.RegUnregASCOM.
 */
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;


namespace ASCOM.AlveRel
{
    /// <summary>
    /// COM class identity for this driver, which must differ from the other wheel's GUID so that
    /// both classes can be registered side by side.
    /// </summary>
    [Guid("c6638ba8-728c-42aa-abe9-c259b3f0575a")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class FilterWheel1 : FilterWheel
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.FilterWheel1";
        private const string driverDesc = "ASCOM AlveRel FilterWheel 1";
        /// <summary>
        /// Index 0 selects the first device. FilterWheel2 passes 1.
        /// </summary>
        public FilterWheel1()
            : base(0, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }

        /// <summary>
        /// Runs when the assembly is registered for COM. The t parameter is unused because the
        /// concrete type is passed explicitly.
        /// </summary>
        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(true, "FilterWheel", driverId, driverDesc, typeof(FilterWheel1));// True if registering
        }

        /// <summary>
        /// Undoes the registration above with the same ID and description.
        /// </summary>
        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "FilterWheel", driverId, driverDesc, typeof(FilterWheel1));// False for unregistering
        }
    }

    [Guid("c6638ba8-728c-52aa-abe9-c259b3f0575a")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class FilterWheel2 : FilterWheel
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.FilterWheel2";
        private const string driverDesc = "ASCOM AlveRel FilterWheel 2";
        public FilterWheel2()
            : base(1, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }

        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(true, "FilterWheel", driverId, driverDesc, typeof(FilterWheel2));// True if registering
        }

        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "FilterWheel", driverId, driverDesc, typeof(FilterWheel2));// False for unregistering
        }
    }
}
