/*
 * Exposes a filter wheel as a COM-visible ASCOM driver. It keeps per-slot names and focus offsets
 * from the ASCOM Profile and talks to the hardware through a Tcam handle held in fw_. The
 * constructor reads the settings and slot count and fills names_ and offsets_. Setting Connected
 * to true loads the native library, picks a device id and opens fw_, which Position needs. The
 * setup dialog and the IInternalFilterWheel accessors read and replace the same fields, and the
 * static sid_ carries a chosen device id to instances created later.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;
using ASCOM.DeviceInterface;
using System.Runtime.Remoting.Messaging;

namespace ASCOM.ZenlaRia
{
    [Guid("2d8a1516-9d3e-4ac8-8d38-3d2acd5931d0")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class FilterWheel: IFilterWheelV2, IInternalFilterWheel
    {
        const string driverId_ = "ASCOM.ZenlaRia.FilterWheel";
        const string driverDesc_ = "ASCOM ZenlaRia FilterWheel";
        /// <summary>
        /// This field is static, so an id picked in the setup dialog is copied into id_ by every
        /// instance constructed afterwards in the same process.
        /// </summary>
        private static string sid_;
        private IntPtr dllptr_;
        private Profile profile_;
        private bool bidir_;
        private string[] names_;
        private int[] offsets_;
        /// <summary>
        /// This is non-null only while connected; IsConnected, Dispose and the Connected setter all
        /// treat this field as the sole connection state.
        /// </summary>
        private Tcam fw_;
        private string id_;
        private int slot_;

        public FilterWheel()
        {
            profile_ = new Profile();
            profile_.DeviceType = "FilterWheel";
            id_ = sid_;
            // Only the exact string "true" enables bidirectional mode; any other stored value,
            // including "True", leaves bidir_ false.
            bidir_ = profile_.GetValue(driverId_, "Bidir", "", "false") == "true";
            // slot_ must be set before LoadNameOffset, which sizes both arrays from it.
            slot_ = DllUtil.GetSlot(profile_, driverId_);
            LoadNameOffset();
            // A failed load is not reported here; the Connected setter loads again and throws if
            // dllptr_ is still zero.
            DllUtil.TrytoLoadDll(ref dllptr_);
        }

        /// <summary>
        /// Rebuilds names_ and offsets_ from the profile, replacing any arrays set through setName
        /// or setOffset.
        /// </summary>
        private void LoadNameOffset()
        {
            names_ = new string[slot_];
            offsets_ = new int[slot_];
            for (int i = 0; i < slot_; i++)
            {
                names_[i] = profile_.GetValue(driverId_, "Name", i.ToString(), "");
                // Keys are indexed by the slot number as a string; an unparsable offset leaves 0
                // in offsets_[i], because TryParse writes the default on failure.
                int.TryParse(profile_.GetValue(driverId_, "Offset", i.ToString(), "0"), out offsets_[i]);
            }
        }

        //
        // PUBLIC COM INTERFACE IFilterWheelV2 IMPLEMENTATION
        //

        #region Common properties and methods.

        public void SetupDialog()
        {
            using (SetupDialogFilterWheel dlg = new SetupDialogFilterWheel(profile_, driverId_, this, id_, fw_))
            {
                if (dlg.ShowDialog() == DialogResult.OK && !IsConnected)
                {
                    // The new id is taken only when the dialog is accepted while disconnected, so
                    // an open device is never swapped under fw_.
                    sid_ = id_ = dlg.id;
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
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

        /// <summary>
        /// Closes the device the same way as Connected = false; a second call does nothing because
        /// fw_ has been cleared.
        /// </summary>
        public void Dispose()
        {
            if (fw_ != null)
            {
                fw_.Close();
                fw_ = null;
            }
        }

        public bool Connected
        {
            get
            {
                return IsConnected;
            }
            set
            {
                // Setting the current state again is a no-op, so a repeated connect does not
                // reopen the device.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    DllUtil.TrytoLoadDll(ref dllptr_);
                    if (dllptr_ == IntPtr.Zero)
                        throw new ASCOM.DriverException("zenlariacam.dll is missing.");
                    // With no saved id, the first enumerated wheel is used.
                    if (string.IsNullOrEmpty(id_))
                    {
                        Tcam.DeviceV2[] wheels = EnumUtil.EnumFilterWheel();
                        if (wheels.Length <= 0)
                            throw new ASCOM.DriverException("No filter wheel found.");
                        id_ = wheels[0].id;
                    }
                    // slot is passed by ref, so the opened device can report its own slot count;
                    // if it differs, e.g. 5 configured but 7 reported, slot_ becomes 7 and names
                    // and offsets are reloaded with 7 entries.
                    int slot = slot_;
                    fw_ = DllUtil.OpenFilterWheel(id_, 1, ref slot);
                    if (slot_ != slot)
                    {
                        slot_ = slot;
                        LoadNameOffset();
                    }
                }
                else
                {
                    if(fw_ != null)
                    {
                        fw_.Close();
                        fw_ = null;
                    }
                }
            }
        }

        public string Description
        {
            get
            {
                return driverDesc_;
            }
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
                System.Version v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return string.Format("{0}.{1}", v.Major, v.Minor);
            }
        }

        public short InterfaceVersion
        {
            get
            {
                return 2;
            }
        }

        public string Name
        {
            get
            {
                return driverId_;
            }
        }

        #endregion

        #region IFilterWheel Implementation

        public short Position
        {
            get
            {
                CheckConnected("Position");
                int pos = -1;
                // A false return throws with the device's HResult, so only a position the device
                // reported is cast to short.
                if (!fw_.get_Option(Tcam.eOPTION.OPTION_FILTERWHEEL_POSITION, out pos))
                    throw new ASCOM.DriverException("Position", fw_.HResult);
                return (short)pos;
            }

            set
            {
                // Negative values are rejected before the connection check, so they raise
                // InvalidValueException even when disconnected.
                if (value < 0)
                    throw new InvalidValueException("Position");
                CheckConnected("Position");
                int pos = value;
                // In bidirectional mode 0x100 is ORed into the value sent, e.g. position 3 goes
                // out as 0x103.
                if (bidir_)
                    pos |= 0x100;
                if (!fw_.put_Option(Tcam.eOPTION.OPTION_FILTERWHEEL_POSITION, pos))
                {
                    // This one HResult is mapped to InvalidValueException; every other failure
                    // becomes a DriverException carrying the HResult.
                    if(fw_.HResult == unchecked((int)0x80070057))
                        throw new InvalidValueException("Position");
                    throw new ASCOM.DriverException("Position", fw_.HResult);
                }
            }
        }

        public string[] Names
        {
            get 
            {
                // When GUtil.IsSharpCap() is true, a copy is returned with blank names replaced by
                // the 1-based slot number, e.g. an empty slot 0 becomes "1". Otherwise the stored
                // array itself is returned, so changes a caller makes reach names_.
                if (GUtil.IsSharpCap()) {
                    string[] names = new string[names_.Length];
                    for(int i = 0; i < names.Length; i++) {
                        names[i] = names_[i];
                        if (string.IsNullOrEmpty(names[i]))
                            names[i] = (i + 1).ToString();
                    }
                    return names;
                }
                return names_; 
            }
        }

        public int[] FocusOffsets
        {
            // Returns the stored array itself, so a caller's edits change offsets_ directly.
            get { return offsets_; }
        }

        #endregion

        #region IInternalFilterWheel

        public string[] getName()
        {
            return names_;
        }

        public void setName(string[] name)
        {
            names_ = name;
        }

        public int getSlot()
        {
            return slot_;
        }

        public void setSlot(int slot)
        {
            // Only a changed count is applied; it goes to the device at once when one is open, and
            // otherwise reaches it through OpenFilterWheel on the next connect.
            if (slot != slot_)
            {
                slot_ = slot;
                if (fw_ != null)
                    fw_.put_Option(Tcam.eOPTION.OPTION_FILTERWHEEL_SLOT, slot_);
            }
        }

        public bool getDir()
        {
            return bidir_;
        }

        public void setDir(bool bidir)
        {
            bidir_ = bidir;
        }

        public int[] getOffset()
        {
            return offsets_;
        }

        public void setOffset(int[] offset)
        {
            offsets_ = offset;
        }

        #endregion

        #region ASCOM Registration

        /// <summary>
        /// t is ignored; registration always uses typeof(FilterWheel) with this driver's id and
        /// description.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            DllUtil.RegUnregASCOM(true, "FilterWheel", driverId_, driverDesc_, typeof(FilterWheel));
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            DllUtil.RegUnregASCOM(false, "FilterWheel", driverId_, driverDesc_, typeof(FilterWheel));
        }
        
        #endregion

        #region Private properties and methods

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return fw_ != null;
            }
        }
        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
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
