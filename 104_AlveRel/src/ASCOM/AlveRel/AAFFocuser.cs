using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;

using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Reflection;

namespace ASCOM.AlveRel
{
    /// <summary>
    /// ASCOM Focuser driver for AlveRel.
    /// </summary>
    [Guid("8cd4d829-cd10-4493-a2e0-9265336dc7b1")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AAF : IFocuserV2
    {
        private const string driverId_ = "ASCOM.AlveRel.AAF";
        private const string driverDesc_ = "ASCOM AlveRel AAF";

        /// <summary>
        /// Static so a device id picked in the setup dialog carries over to driver instances
        /// created later in the same process; null means no device has been chosen yet.
        /// </summary>
        private static string sid_ = null; //AlveRel id of the device

        private IntPtr dllptr_;

        private Profile profile_ = null;

        private Tcam aaf_ = null;
        private string id_;

        public AAF()
        {
            profile_ = new Profile();
            profile_.DeviceType = "AAF";

            // Each instance starts from the last id picked in the setup dialog, which may be null.
            id_ = sid_;
            DllUtil.TrytoLoadDll(ref dllptr_);
        }

        public void SetupDialog()
        {
            using (SetupDialogAAF F = new SetupDialogAAF(id_, aaf_))
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK && !IsConnected)
                {
                    // The choice is stored only when the dialog is confirmed and nothing is open,
                    // so the id never changes under an open handle.
                    sid_ = id_ = F.id;
                }
            }
        }

        public ArrayList SupportedActions
        {
            get { return new ArrayList(); }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        public void Dispose()
        {
            // Closes any open handle, leaving the driver disconnected.
            if (aaf_ != null)
            {
                aaf_.Close();
                aaf_ = null;
            }
        }

        public bool Link
        {
            get { return Connected; }
            set { Connected = value; }
        }

        public bool Connected
        {
            get { return IsConnected; }
            set
            {
                // Setting the current state again does nothing, so a repeated connect never opens
                // a second handle.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // The library is loaded again here because loading in the constructor may have
                    // failed; connecting cannot go on without it.
                    DllUtil.TrytoLoadDll(ref dllptr_);
                    if (dllptr_ == IntPtr.Zero)
                        throw new ASCOM.DriverException("toupcam.dll is missing.");
                    // With no id chosen, the first device enumerated is used and its id is kept,
                    // so later reconnects reach the same device.
                    if (string.IsNullOrEmpty(id_))
                    {
                        var devs = EnumUtil.EnumAAF();
                        if (devs.Length <= 0)
                            throw new ASCOM.DriverException("No AAF found.");
                        id_ = devs[0].id;
                    }
                    // Whether the driver counts as connected depends only on this handle being
                    // non-null.
                    aaf_ = DllUtil.Open(id_, 1);
                }
                else
                {
                    if (aaf_ != null)
                    {
                        aaf_.Close();
                        aaf_ = null;
                    }
                }
            }
        }

        public string Description
        {
            get { return driverDesc_; }
        }

        public string DriverInfo
        {
            get { return string.Format("{0} {1}", driverDesc_, "6.5.27298.20241220"); }
        }

        public string DriverVersion
        {
            get
            {
                System.Version v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // Only the major and minor parts of the assembly version are reported.
                return string.Format("{0}.{1}", v.Major, v.Minor);
            }
        }

        public short InterfaceVersion
        {
            // ASCOM interface version reported to clients, separate from the assembly version in
            // DriverVersion.
            get { return 3; }
        }

        public string Name
        {
            get { return driverId_; }
        }

        /// <summary>
        /// True if this focuser is capable of absolute position; that is, being commanded to a specific step location.
        /// </summary>
        public bool Absolute
        {
            get { return true; }
        }

        /// <summary>
        /// True if the focuser is currently moving to a new position. False if the focuser is stationary.
        /// </summary>
        public bool IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                int val = 0;
                // Only a non-zero value counts as moving; the call's result is not checked, so a
                // failed call reads as stationary.
                aaf_.AAF(Tcam.eAAF.AAF_ISMOVING, 0, out val);
                return val != 0;
            }
        }

        /// <summary>
        /// Maximum increment size allowed by the focuser;
        /// i.e. the maximum number of steps allowed in one move operation.
        /// </summary>
        public int MaxIncrement
        {
            get
            {
                CheckConnected("MaxIncrement");
                int val = 0;
                // The call's result is not checked, so a failed read returns 0.
                aaf_.AAF(Tcam.eAAF.AAF_GETMAXINCREMENT, 0, out val);
                return val;
            }
        }

        /// <summary>
        /// Maximum step position permitted.
        /// </summary>
        public int MaxStep
        {
            get
            {
                CheckConnected("MaxStep");
                int val = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETMAXSTEP, 0, out val);
                return val;
            }
        }

        /// <summary>
        /// Current focuser position, in steps.
        /// </summary>
        public int Position
        {
            get
            {
                CheckConnected("Position");
                int val = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETPOSITION, 0, out val);
                return val;
            }
        }

        /// <summary>
        /// Step size (microns) for the focuser.
        /// </summary>
        public double StepSize
        {
            get
            {
                CheckConnected("StepSize");
                int fn;
                // The boolean result of this call is the only one the driver checks; when it is
                // false, StepSize is reported as not implemented rather than returning a value.
                bool ok = aaf_.AAF(Tcam.eAAF.AAF_GETFINE, 0, out fn);
                if (ok)
                    return fn;
                throw new ASCOM.PropertyNotImplementedException("StepSize", false);
            }
        }

        /// <summary>
        /// True if the focuser is capable of temperature compensation to counter expansion or contraction
        /// of the telescope structures due to thermal effects. If true, temperature compensation is avtive
        /// unless turned off in Focuser software (only some focusers support this). If false, the focuser
        /// is not capable of temperature compensation.
        /// </summary>
        public bool TempComp
        {
            get { return false; }
            set { throw new ASCOM.PropertyNotImplementedException("TempComp", true); }
        }

        /// <summary>
        /// True if the focuser's level of temperature compensation is available for you to read, false otherwise.
        /// </summary>
        public bool TempCompAvailable
        {
            get { return false; }
        }

        /// <summary>
        /// Current ambient temperature measured by the focuser's on-board probe, in degrees Celsius.
        /// </summary>
        public double Temperature
        {
            get
            {
                CheckConnected("Temperature");
                int val = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETTEMP, 0, out val);
                // The device reports temperature in tenths of a degree, so a raw 253 becomes 25.3
                // degrees Celsius.
                return val / 10.0;
            }
        }

        /// <summary>
        /// Immediately stop any focuser motion due to a previous Move() method call.
        /// </summary>
        public void Halt()
        {
            CheckConnected("Halt");
            // Halt and Move return as soon as the command is sent; callers watch IsMoving to see
            // when motion ends.
            aaf_.AAF(Tcam.eAAF.AAF_HALT, 0);
        }

        /// <summary>
        /// Moves the focuser to a new position.
        /// </summary>
        /// <param name="Position">Step position to move to.</param>
        public void Move(int Position)
        {
            CheckConnected("Move");
            // Position is an absolute step target, since Absolute is always true.
            aaf_.AAF(Tcam.eAAF.AAF_SETPOSITION, Position);
        }

        #region ASCOM Registration

        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // The type argument is ignored; registration always uses this class and the Focuser
            // device type.
            DllUtil.RegUnregASCOM(true, "Focuser", driverId_, driverDesc_, typeof(AAF));
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            DllUtil.RegUnregASCOM(false, "Focuser", driverId_, driverDesc_, typeof(AAF));
        }

        #endregion

        #region Private properties and methods
        /// <summary>
        /// Connected means a device handle is open; a handle is opened only by the Connected setter
        /// and released on disconnect or Dispose.
        /// </summary>
        private bool IsConnected
        {
            get { return aaf_ != null; }
        }

        /// <summary>
        /// Called first by every member that talks to the device, so none of them reaches a null
        /// handle.
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        #endregion
    }
}
