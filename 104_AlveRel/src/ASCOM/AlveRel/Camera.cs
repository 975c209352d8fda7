using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;


namespace ASCOM.AlveRel
{
    // This code is mostly a presentation layer for the functionality in the Camera class.
    [Guid("1906632e-f2f2-4732-9045-101344438c78")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Camera1 : Camera
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.Camera1";
        /// <summary>
        /// This description is the name the platform lists for the driver.
        /// </summary>
        private const string driverDesc = "ASCOM AlveRel Camera 1";
        /// <summary>
        /// Index 0 selects the first camera; Camera2 and Camera3 use 1 and 2.
        /// </summary>
        public Camera1()
            : base(0, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }

        /// <summary>
        /// COM registration calls this with the type being registered; the argument is unused
        /// because each class passes its own type.
        /// </summary>
        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            // The device type string "Camera" picks the platform category the driver is listed
            // under.
            DllUtil.RegUnregASCOM(true, "Camera", driverId, driverDesc, typeof(Camera1));// True if registering
        }

        /// <summary>
        /// Runs on COM unregistration; the false flag removes the entry that the matching true call
        /// added.
        /// </summary>
        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "Camera", driverId, driverDesc, typeof(Camera1));// False for unregistering
        }
    }

    /// <summary>
    /// Only the second group differs between the camera Guids (f2f2, f2f3, f2f4); each must remain
    /// distinct.
    /// </summary>
    [Guid("1906632e-f2f3-4732-9045-101344438c78")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Camera2 : Camera
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.Camera2";
        private const string driverDesc = "ASCOM AlveRel Camera 2";
        /// <summary>
        /// Index 1 selects the second camera.
        /// </summary>
        public Camera2()
            : base(1, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }

        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(true, "Camera", driverId, driverDesc, typeof(Camera2));// True if registering
        }

        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "Camera", driverId, driverDesc, typeof(Camera2));// False for unregistering
        }
    }

    /// <summary>
    /// A fourth camera would need another class with a new Guid, ID and index.
    /// </summary>
    [Guid("1906632e-f2f4-4732-9045-101344438c78")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Camera3 : Camera
    {
        // driverID and driverDescription must match those used in the construtor.
        private const string driverId = "ASCOM.AlveRel.Camera3";
        private const string driverDesc = "ASCOM AlveRel Camera 3";
        /// <summary>
        /// Index 2 selects the third camera.
        /// </summary>
        public Camera3()
            : base(2, driverId, driverDesc) // cameraNumber, driverID, driverDescription
        { }

        [ComRegisterFunction()]
        public static void RegisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(true, "Camera", driverId, driverDesc, typeof(Camera3));// True if registering
        }

        [ComUnregisterFunction()]
        public static void UnregisterASCOM(System.Type t)
        {
            DllUtil.RegUnregASCOM(false, "Camera", driverId, driverDesc, typeof(Camera3));// False for unregistering
        }
    }
}
