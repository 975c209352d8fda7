using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;

namespace ASCOM.Renbemex {
    //
    // Driver ID and descriptive string that shows in the Chooser
    //
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Guid("64598397-bbda-467d-aa9c-4af2344118d9")]
    public class FilterWheel : IFilterWheelV2, IInternalFilterWheel {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        private const string driverId_ = "ASCOM.Renbemex.FilterWheel";

        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private const string driverDesc_ = "ASCOM Renbemex FilterWheel";

        private IntPtr dllptr_;
        private Profile profile_;
        private bool dir_;
        private string[] names_;
        private int[] offsets_;
        private Toupcam fw_;
        private int slot_;

        /// <summary>
        /// Initializes a new instance of the <see cref="FilterWheel"/> class. 
        /// Must be public to be registered via COM.
        /// </summary>
        public FilterWheel() {
            profile_ = new Profile();
            profile_.DeviceType = "FilterWheel";
            // Reversed direction defaults to on; any stored text other than "true" turns it off.
            dir_ = profile_.GetValue(driverId_, "Dir", "", "true") == "true";
            // A missing or unparsable Slot value leaves slot_ at 0, which ValidateSlot then
            // replaces, so a count outside the dialog's list always becomes 7.
            int.TryParse(profile_.GetValue(driverId_, "Slot", "", "7"), out slot_);
            DefineFilterWheelDialog.ValidateSlot(ref slot_);
            // The arrays are sized from the validated slot count; names or offsets stored for
            // higher indices are ignored.
            names_ = new string[slot_];
            offsets_ = new int[slot_];
            for (int i = 0; i < slot_; ++i)
            {
                names_[i] = profile_.GetValue(driverId_, "Name", i.ToString(), "");
                // An offset that fails to parse is left at 0.
                int.TryParse(profile_.GetValue(driverId_, "Offset", i.ToString(), "0"), out offsets_[i]);
            }
        }

        //
        // PUBLIC COM INTERFACE IFilterWheelV2 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            // The dialog receives the live wheel (null while disconnected) so a changed slot count
            // can be pushed to the hardware at once.
            using (SetupDialogFilterWheel F = new SetupDialogFilterWheel(profile_, driverId_, this, fw_))
            {
                F.ShowDialog();
            }
        }

        public ArrayList SupportedActions {
            get {
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific action.
        /// </summary>
        /// <param name="actionName">A well known name that identifies the action to be executed.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        public string Action(string actionName, string actionParameters) {
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw"></param>
        /// if <c>true</c>, the command is transmitted 'as-is'.
        /// if <c>false</c>, protocol framing characters may be added prior to transmission.
        public void CommandBlind(string command, bool raw) {
            throw new MethodNotImplementedException("CommandBlind");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw"></param>
        /// if <c>true</c>, the command is transmitted 'as-is'.
        /// if <c>false</c>, protocol framing characters may be added prior to transmission.
        /// <returns></returns>
        public bool CommandBool(string command, bool raw) {
            throw new MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw"></param>
        /// if <c>true</c>, the command is transmitted 'as-is'.
        /// if <c>false</c>, protocol framing characters may be added prior to transmission.
        /// <returns></returns>
        public string CommandString(string command, bool raw) {
            throw new MethodNotImplementedException("CommandString");
        }

        public void Dispose() {
            // Close the filter wheel if it is open
            if (fw_ != null) {
                fw_.Close();
                fw_ = null;
            }
        }
        #endregion

        #region IFilterWheel Implementation

        public bool Connected
        {
            get { return IsConnected; }
            set
            {
                // Setting the current state again is a no-op, so repeated connects never open a
                // second wheel.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // The native library has to be loaded before anything is enumerated or opened;
                    // dllptr_ stays zero when loading fails.
                    DllUtil.TrytoLoadDll(ref dllptr_);
                    if (dllptr_ == IntPtr.Zero)
                        throw new ASCOM.DriverException("Connected failed, tscam.dll is missing.");

                    Toupcam.DeviceV2[] devs = EnumUtil.EnumFilterWheel();
                    if (devs.Length <= 0)
                        throw new ASCOM.DriverException("Connected failed, no filter wheel found.");

                    // Only the first wheel enumerated is used; any others are ignored.
                    fw_ = Toupcam.Open(devs[0].id);
                    if (fw_ == null)
                        throw new ASCOM.DriverException("Connected failed, open failed");
                    // The wheel is told the configured slot count straight after opening, before
                    // any move is requested.
                    fw_.put_Option(Toupcam.eOPTION.OPTION_FILTERWHEEL_SLOT, slot_);
                }
                else
                {
                    // Disconnecting releases the handle, and a null fw_ is what marks the driver
                    // as disconnected.
                    if (fw_ != null)
                    {
                        fw_.Close();
                        fw_ = null;
                    }
                }
            }
        }

        public string Description
        {
            // Do not confuse this with the Name property (below)
            get { return driverDesc_; }
        }

        public string DriverInfo
        {
            get { return string.Format("{0} {1}", driverDesc_, "6.5.21952.20230103");} 
        }

        public string DriverVersion
        {
            get   {
                // Only major and minor are reported, so build and revision changes do not show
                // here.
                Version version = Assembly.GetExecutingAssembly().GetName().Version;
                return string.Format("{0}.{1}", version.Major, version.Minor);
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get { return 2; }
        }

        public string Name
        {
            // This is the device name as it is displayed on the Chooser 
            get  {
                return driverId_;
            }
        }

        #endregion

        #region IFilterWheel Members

        public short Position
        {
            get {
                CheckConnected("Position");
                int pos = -1;
                // A failed read is reported together with the device's HRESULT.
                if (!fw_.get_Option(Toupcam.eOPTION.OPTION_FILTERWHEEL_POSITION, out pos))
                    throw new DriverException("Position", fw_.HResult);
                return (short)pos;
            }
            set {
                CheckConnected("Position");
                int pos = value;
                // Bit 0x0100 asks for the reverse direction while the low byte keeps the slot, so
                // slot 3 reversed is sent as 0x0103 (259).
                if (dir_)
                    pos |= 0x0100;
                if (!fw_.put_Option(Toupcam.eOPTION.OPTION_FILTERWHEEL_POSITION, pos))
                {
                    // 0x80070057 is E_INVALIDARG, meaning a slot the wheel rejects, so it is
                    // reported as an invalid value rather than a driver fault.
                    if (fw_.HResult == unchecked((int)0x80070057))
                        throw new InvalidValueException("Position");
                    throw new DriverException("Position", fw_.HResult);
                }
            }
        }

        #endregion

        #region FilterWheel2 Implementation

        public string[] Names
        {
            // The stored arrays are returned directly, and their length follows the slot count
            // held in the driver.
            get { return names_;  }
        }

        public int[] FocusOffsets
        {
            get { return offsets_; }
        }

        #endregion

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

        /// <summary>
        /// Changing the slot count reaches the device at once while connected; otherwise it is
        /// applied on the next connect.
        /// </summary>
        public void setSlot(int slot)
        {
            // The names and offsets arrays are not resized here, so callers have to replace them
            // to match the new count.
            if (slot != slot_)
            {
                slot_ = slot;
                if (fw_ != null)
                    fw_.put_Option(Toupcam.eOPTION.OPTION_FILTERWHEEL_SLOT, slot_);
            }
        }

        public bool getDir()
        {
            return dir_;
        }

        public void setDir(bool dir)
        {
            dir_ = dir;
        }

        public int[] getOffset()
        {
            return offsets_;
        }

        public void setOffset(int[] offset)
        {
            offsets_ = offset;
        }

        #region 私有的方法和属性


        /// <summary>
        /// Register the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered.
        /// </summary>
        /// <param name="t">The type being registered</param>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t) {
            // The same ProgID and description are used for both registration and removal, so the
            // two calls stay paired.
            DllUtil.RegUnregASCOM(true, "FilterWheel", driverId_, driverDesc_, typeof(FilterWheel));
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t) {
            DllUtil.RegUnregASCOM(false, "FilterWheel", driverId_, driverDesc_, typeof(FilterWheel));
        }

        /// <summary>
        /// Connection state is nothing more than whether a wheel handle is held.
        /// </summary>
        private bool IsConnected {
            get {
                return fw_ != null;
            }
        }
        private void CheckConnected(string message) {
            if (!IsConnected)
                throw new NotConnectedException(message);
        }
        #endregion
    }
}
