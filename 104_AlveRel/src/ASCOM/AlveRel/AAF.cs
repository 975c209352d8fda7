using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Runtime.InteropServices;

namespace ASCOM.AlveRel
{
    /// <summary>
    /// Each numbered class is a separate COM object, so its Guid must stay unique and unchanged
    /// once registered; clients find the driver by this class ID.
    /// </summary>
    [Guid("8cd4d829-cd10-4493-a2e0-9265336dc7b1")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AAF1 : AAF
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.AAF1";
        /// <summary>
        /// The same constants are passed to the base constructor and to both registration calls, so
        /// editing one here keeps the three in step.
        /// </summary>
        private const string driverDesc = "ASCOM AlveRel AAF 1";
        /// <summary>
        /// The first base argument is the zero-based device index; AAF1 to AAF3 use 0, 1 and 2.
        /// </summary>
        public AAF1()
            : base(0, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }
        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            // AAF drivers register under the "Focuser" device type, not under a type named after
            // the class.
            DllUtil.RegUnregASCOM(true, "Focuser", driverId, driverDesc, typeof(AAF1));// True if registering
        }

        /// <summary>
        /// Unregistering must pass the same device type, ID and type as registering so the same
        /// entry is removed.
        /// </summary>
        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "Focuser", driverId, driverDesc, typeof(AAF1));// False for unregistering
        }
    }

    /// <summary>
    /// Differs from AAF1's Guid only in the fourth group (a2e0, a2e1, a2e2); a new instance needs
    /// its own value.
    /// </summary>
    [Guid("8cd4d829-cd10-4493-a2e1-9265336dc7b1")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AAF2 : AAF
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.AAF2";
        private const string driverDesc = "ASCOM AlveRel AAF 2";
        /// <summary>
        /// Index 1 selects the second device.
        /// </summary>
        public AAF2()
            : base(1, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }
        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(true, "Focuser", driverId, driverDesc, typeof(AAF2));// True if registering
        }
        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "Focuser", driverId, driverDesc, typeof(AAF2));// False for unregistering
        }
    }

    [Guid("8cd4d829-cd10-4493-a2e2-9265336dc7b1")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AAF3 : AAF
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.AAF3";
        private const string driverDesc = "ASCOM AlveRel AAF 3";
        /// <summary>
        /// Index 2 selects the third device.
        /// </summary>
        public AAF3()
            : base(2, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }
        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(true, "Focuser", driverId, driverDesc, typeof(AAF3));// True if registering
        }
        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "Focuser", driverId, driverDesc, typeof(AAF3));// False for unregistering
        }
    }
}
