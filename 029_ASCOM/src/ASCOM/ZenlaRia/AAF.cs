/*
 * Exposes a ZenlaRia AAF as an ASCOM IFocuserV2 focuser that COM clients can create. Connecting
 * loads the native library, picks a device id and opens a Tcam handle. Every hardware property and
 * command then becomes one Tcam.AAF call with an eAAF code. The opened handle doubles as the
 * connection flag. A static id lets a device chosen in the setup dialog carry over to focuser
 * instances created later.
 */
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Timers;
using System.Windows.Forms;
namespace ASCOM.ZenlaRia
{
    [Guid("a310ac3d-0f52-4211-8622-5c5c96b471f7")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)] 
    public class AAF : IFocuserV2
    {
        private const string driverId_ = "ASCOM.ZenlaRia.AAF";
        private const string driverDesc_ = "ASCOM ZenlaRia AAF";
        /// <summary>
        /// Static, so it is shared by every instance; the constructor copies it into id_, and the
        /// setup dialog updates both.
        /// </summary>
        private static string sid_;
        private IntPtr dllptr_;
        private Profile profile_;
        /// <summary>
        /// Non-null exactly while connected; IsConnected reads only this field, and both
        /// disconnecting and Dispose close it and reset it to null.
        /// </summary>
        private Tcam aaf_;
        /// <summary>
        /// The device id used when connecting; if it is null or empty, Connected picks the first
        /// enumerated AAF.
        /// </summary>
        private string id_;

        public AAF() 
        {
            profile_ = new Profile();
            profile_.DeviceType = "AAF";
            id_ = sid_;
            // Loads the native library at construction; Connected repeats the load, so a failure
            // here only surfaces as an exception on connect.
            DllUtil.TrytoLoadDll(ref dllptr_);
        }

        public void SetupDialog()
        {
            using (var dlg = new SetupDialogAAF(id_, aaf_))
            {
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    if (!IsConnected)
                    {
                        // The new id is applied only while disconnected, so an open handle never
                        // drifts from id_; the static copy makes it the default for later
                        // instances.
                        sid_ = id_ = dlg.id;
                    }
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
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandString");
        }

        public void Dispose()
        {
            if (aaf_ != null)
            {
                aaf_.Close();
                aaf_ = null;
            }
        }

        public bool Link { get { return Connected; } set { Connected = value; } }

        public bool Connected
        {
            get
            {
                return IsConnected;
            }
            set
            {
                // Setting the current state again is a no-op, so it neither reopens nor closes the
                // handle.
                if (value == IsConnected)
                    return;
                if (value)
                {
                    DllUtil.TrytoLoadDll(ref dllptr_);
                    if (dllptr_ == IntPtr.Zero)
                    {
                        throw new DriverException("zenlariacam.dll is missing.");
                    }
                    if (string.IsNullOrEmpty(id_))
                    {
                        // With no stored id, the first enumerated device is used; if none are
                        // found, connecting fails and aaf_ stays null.
                        Tcam.DeviceV2[] ar = EnumUtil.EnumAAF();
                        if (ar.Length > 0)
                        {
                            id_ = ar[0].id;
                        }
                        else
                        {
                            throw new DriverException("No AAF found.");
                        }
                    }
                    // The result becomes aaf_, so the driver counts as connected whenever Open
                    // returns non-null.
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
            get
            {
                return string.Format("{0} {1}", driverDesc_, "6.5.27298.20241220");
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return String.Format("{0}.{1}", version.Major, version.Minor);
            }
        }

        public short InterfaceVersion { get { return 3; } }
        public string Name { get { return driverId_; } }
        /// <summary>
        /// Absolute is true, so Move receives a target position rather than a relative step count.
        /// </summary>
        public bool Absolute { get { return true; } }

        public bool IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                int ismoving = 0;
                aaf_.AAF(Tcam.eAAF.AAF_ISMOVING, 0, out ismoving);
                // The device reports motion as an integer, and any nonzero value counts as moving.
                return ismoving != 0;
            }
        }

        public int MaxIncrement
        {
            get
            {
                CheckConnected("MaxIncrement");
                int maxincrement = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETMAXINCREMENT, 0, out maxincrement);
                return maxincrement;
            }
        }

        public int MaxStep
        {
            get
            {
                CheckConnected("MaxStep");
                int maxstep = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETMAXSTEP, 0, out maxstep);
                return maxstep;
            }
        }

        public int Position
        {
            get
            {
                CheckConnected("Position");
                int pos = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETPOSITION, 0, out pos);
                return pos;
            }
        }

        public double StepSize
        {
            get
            {
                CheckConnected("StepSize");
                int offset = 0;
                // The boolean result of the AAF call decides the outcome: on success the reported
                // value is returned, and on failure StepSize is reported as not implemented.
                if (aaf_.AAF(Tcam.eAAF.AAF_GETFINE, 0, out offset))
                    return offset;
                else
                    throw new ASCOM.PropertyNotImplementedException("StepSize", false);
            }
        }

        public bool TempComp
        {
            get { return false; }
            // The true argument marks the setter as the unimplemented accessor; reading always
            // returns false.
            set { throw new ASCOM.PropertyNotImplementedException("TempComp", true); }
        }

        public bool TempCompAvailable
        {
            get { return false; }
        }

        public double Temperature
        {
            get
            {
                CheckConnected("Temperature");
                int temp = 0;
                aaf_.AAF(Tcam.eAAF.AAF_GETTEMP, 0, out temp);
                // The device reports tenths of a degree, so a raw 235 becomes 23.5 and a raw -52
                // becomes -5.2.
                return temp / 10.0;
            }
        }

        public void Halt()
        {
            CheckConnected("Halt");
            aaf_.AAF(Tcam.eAAF.AAF_HALT, 0);
        }

        public void Move(int Position)
        {
            CheckConnected("Move");
            // The argument is sent as the absolute target position, matching Absolute being true.
            aaf_.AAF(Tcam.eAAF.AAF_SETPOSITION, Position);
        }

        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            // The Type argument is not used; registration always describes the AAF class as a
            // Focuser under the fixed id and description.
            DllUtil.RegUnregASCOM(true, "Focuser", driverId_, driverDesc_, typeof(AAF));
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            DllUtil.RegUnregASCOM(false, "Focuser", driverId_, driverDesc_, typeof(AAF));
        }

        #region private funcs

        private bool IsConnected
        {
            get { return aaf_ != null; }
        }

        /// <summary>
        /// Guards every hardware member so that calling one before connecting throws
        /// NotConnectedException, named after the member, instead of dereferencing a null handle.
        /// </summary>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }

        #endregion
    }
}
