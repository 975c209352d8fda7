using System;
using System.Globalization;
using System.Collections;
using System.Runtime.InteropServices;

using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Windows.Forms;
using AlvaRa.EFWSDK;
using System.Linq;
using ASCOM.EFW2.Properties;
using System.Reflection;
using System.Diagnostics;
using ASCOM.EFW_MSGBOX;

namespace ASCOM.EFW2
{
    //
    // Your driver's ID is ASCOM.EFW2.FilterWheel
    //
    // The Guid attribute sets the CLSID for ASCOM.EFW2.FilterWheel
    // The ClassInterface/None attribute prevents an empty interface called
    // _FilterWheel from being created and used as the [default] interface
    //

    [Guid("6F281388-E133-425f-9421-9475DFCDF587")]
    [ClassInterface(ClassInterfaceType.None)]
    public class FilterWheel : IFilterWheelV2
    {
        /// <summary>
        /// The lowercased culture name selects the message language. Only "zh-cn" gets Chinese
        /// text, and every other culture gets English.
        /// </summary>
        string Lang = CultureInfo.CurrentCulture.Name.ToLower();
        /// <summary>
        /// Holds the ID of the wheel in use and its slotNum. GetProperty refreshes it on connect
        /// and on each read of Names.
        /// </summary>
        private EFWdll.EFW_INFO EFWInfo = new EFWdll.EFW_INFO();

        IniFile ini = new IniFile();

        /// <summary>
        /// EFW2 driver for ASCOM.
        /// </summary>
        private static string driverID = "ASCOM.EFW2.FilterWheel";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "GARRINIX FilterWheel (1)";

        /// <summary>
        /// This is what Connected reports. It is not rechecked against the hardware.
        /// </summary>
        private bool bConnected;

        /// <summary>
        /// Built on the first SetupDialog call and then reused for the life of this instance.
        /// </summary>
        private string dllVer = "";

        //
        // PUBLIC COM INTERFACE IFilterWheelV2 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Returns the list of action names supported by this driver.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                // The list is empty because Action supports no names and always throws.
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific action.
        /// </summary>
        /// <param name="actionName">The action.</param>
        /// <param name="actionParameters">list</param>
        /// <exception cref="ASCOM.MethodNotImplementedException">
        /// Raised if this method is not implemented on this driver.
        /// </exception>
        public string Action(string actionName, string actionParameters)
        {
            throw new ASCOM.MethodNotImplementedException("Action");
        }
        /// <summary>
        /// Invokes the specified device-specific action without waiting for a response.
        /// </summary>
        /// <param name="command">Action.</param>
        /// <param name="raw">Whether the command is sent raw</param>
        /// <exception cref="ASCOM.NotConnectedException">
        /// Raised if not connected when invoking the command.
        /// </exception>
        /// <exception cref="ASCOM.MethodNotImplementedException">
        /// Raised if this method is not implemented on this driver.
        /// </exception>
        public void CommandBlind(string command, bool raw)
        {
            // The connection check comes first. While disconnected, callers get
            // NotConnectedException rather than MethodNotImplementedException.
            CheckConnected("CommandBlind");

            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        /// <summary>
        /// Invokes the specified device-specific action and returns a boolean
        /// </summary>
        /// <param name="command">Action</param>
        /// <param name="raw">Whether the command is sent raw</param>
        /// <returns></returns>
        /// <exception cref="ASCOM.NotConnectedException">
        /// Raised if not connected when invoking the command.
        /// </exception>
        /// <exception cref="ASCOM.MethodNotImplementedException">
        /// Raised if this method is not implemented on this driver.
        /// </exception>
        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");

            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        /// <summary>
        /// Invokes the specified device-specific action and returns back a response.
        /// </summary>
        /// <param name="command">Action</param>
        /// <param name="raw">Whether the command is sent raw</param>
        /// <returns></returns>
        /// <exception cref="ASCOM.NotConnectedException">
        /// Raised if not connected when invoking the command.
        /// </exception>
        /// <exception cref="ASCOM.MethodNotImplementedException">
        /// Raised if this method is not implemented on this driver.
        /// </exception>
        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");

            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases the driver. Nothing is held that needs releasing.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Returns true if the device is connected, false if not.
        /// </summary>
        /// <value>
        /// <c>true</c> if connected to the hardware; otherwise, <c>false</c>.
        /// </value>
        /// <exception cref="ASCOM.DriverException">
        /// Thrown if connected is set to True and the connection
        /// attempt fails.
        /// </exception>
        public bool Connected
        {
            get
            {
                return this.bConnected;
            }
            set
            {
                // The flag is set before any open attempt. Every failure path below sets it back
                // to false before throwing, so a failed connect leaves it false.
                bConnected = value;
                if (value)
                {
                    // Having no wheels at all is reported as a communication failure.
                    int count = EFWdll.GetNum();
                    if (count > 0)
                    {
                        // The saved wheel ID is tried first. The saved direction setting is
                        // applied only when that wheel opens.
                        EFWInfo.ID = Settings.Default.EFWID;
                        EFWdll.EFW_ERROR_CODE err = EFWdll.Open(EFWInfo.ID);
                        if (err == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS)
                        {
                            bool bUnid = Settings.Default.Unidirectional;
                            EFWdll.SetDirection(EFWInfo.ID, bUnid);
                        }
                        else
                        {
                            // Falls back to the wheel at index 0. On this path SetDirection is not
                            // called here.
                            EFWdll.GetID(0, out EFWInfo.ID);
                            if (EFWdll.EFW_ERROR_CODE.EFW_SUCCESS != EFWdll.Open(EFWInfo.ID))
                            {
                                bConnected = false;
                                throw new ASCOM.DriverException("Communication Failure", 0);
                            }
                        }

                        // Reloads the wheel's properties after opening, including slotNum, which
                        // Position and FocusOffsets use for range and array size.
                        EFWdll.GetProperty(EFWInfo.ID, out EFWInfo);
                    }
                    else
                    {
                        bConnected = false;
                        throw new ASCOM.DriverException("Communication Failure", 0);
                    }
                }
                else
                {
                    // Closes using whichever ID EFWInfo last held.
                    EFWdll.Close(EFWInfo.ID);
                }
            }
        }

        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        /// <value>
        /// The description.
        /// </value>
        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns extended information about the driver.
        /// </summary>
        /// <value>
        /// The driver info.
        /// </value>
        public string DriverInfo
        {
            get
            {
                return "GARRINIX FilterWheel ASCOM Driver";
            }
        }

        /// <summary>
        /// Returns a string containing only the major and minor version of the driver.
        /// </summary>
        /// <value>
        /// The driver version.
        /// </value>
        public string DriverVersion
        {
            get
            {
                // Get the DLL version number
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
            }
        }

        /// <summary>
        /// The interface version number that the device supports.
        /// </summary>
        /// <value>
        /// The interface version.
        /// </value>
        public short InterfaceVersion
        {
            get
            {
                // IFilterWheelV2 requires the value 2.
                return 2;
            }
        }

        /// <summary>
        /// Private property for the connected state
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return Connected;
            }
        }

        /// <summary>
        /// Aborts with an exception when the device has not been connected
        /// </summary>
        /// <param name="message">Message for the exception</param>
        /// <exception cref="NotConnectedException">Tells ASCOM that the device is not connected</exception>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Returns the friendly name of the driver
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public string Name
        {
            get
            {
                return "GARRINIX FilterWheel";
            }
        }
        #endregion

        #region IFilterWheel Implementation

        public int[] FocusOffsets
        {
            get
            {
                // While disconnected this returns null rather than throwing.
                if (!Connected)
                {
                    return null;
                }
                // There is one entry per slot. This assumes getFocusOffset returns at most slotNum
                // strings, each an integer, because int.Parse throws FormatException otherwise.
                int[] offset = new int[EFWInfo.slotNum];
                string[] offsets = EFWdll.getFocusOffset(EFWInfo.slotNum, Settings.Default.FocusOffsets);//get users' saved value,if failure,replace with 0
                int slot = 0;
                foreach (var offsetText in offsets)
                {
                    offset[slot++] = int.Parse(offsetText);
                }
                return offset;
            }
        }

        public String[] Names
        {
            get
            {
                // While disconnected this returns null rather than throwing.
                if (!Connected)
                {
                    return null;
                }
                // Re-reads the properties so the name list is sized to the wheel's current
                // slotNum.
                EFWdll.GetProperty(EFWInfo.ID, out EFWInfo);
                return EFWdll.getSlotName(EFWInfo.slotNum, Settings.Default.SlotName);//get users'saved value,if failure,replace with default
            }
        }

        public short Position
        {
            get
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                int p;
                // Any failed read is reported as InvalidValueException.
                if (EFWdll.EFW_ERROR_CODE.EFW_SUCCESS != EFWdll.GetPosition(EFWInfo.ID, out p))
                {
                    throw new ASCOM.InvalidValueException();
                }
                return (short)p;
            }
            set
            {
                if (!Connected)
                {
                    throw new ASCOM.NotConnectedException();
                }
                // Slots are zero-based. A wheel with slotNum = 7 accepts 0 through 6, and 7 or a
                // negative value throws.
                if (value < 0 || value >= EFWInfo.slotNum)
                {
                    throw new ASCOM.InvalidValueException();
                }

                if (EFWdll.EFW_ERROR_CODE.EFW_SUCCESS != EFWdll.SetPosition(EFWInfo.ID, value))
                {
                    throw new ASCOM.DriverException("Communication Failure", 0);
                }
            }
        }

        /// <summary>
        /// Works whether connected or not. When no wheel is detected, it shows a warning and the
        /// dialog never opens.
        /// </summary>
        public void SetupDialog()
        {
            int count;
            count = EFWdll.GetNum();
            if (count > 0)
            {
                if (Connected)
                {
                    // A failed position read on an open wheel is taken to mean the wheel is gone.
                    // The dialog is then skipped.
                    if (EFWdll.EFW_ERROR_CODE.EFW_SUCCESS != EFWdll.GetPosition(EFWInfo.ID, out int post))
                    {
                        if (Lang == "zh-cn")
                            MessageBox.Show("此EFW不存在", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        else
                            MessageBox.Show("This EFW is removed", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }
                }
                else
                    EFWInfo.ID = Settings.Default.EFWID;
            }
            else
            {
                if (Lang == "zh-cn")
                    MessageBox.Show("没有检测到EFW", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                else
                    MessageBox.Show("No EFW detected", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            if (dllVer == "")
            {
                Assembly asm = System.Reflection.Assembly.GetExecutingAssembly();
                FileVersionInfo Info = FileVersionInfo.GetVersionInfo(asm.Location);
                dllVer = string.Format("V{0}", Info.FileVersion);
            }

            // Passes the wheel count and whether the driver is currently disconnected.
            using (SetupDialogForm F = new SetupDialogForm(EFWInfo, count, !Connected, dllVer))
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // OK keeps the changes the dialog made to Settings. Any other result reloads
                    // the stored values and discards those changes.
                    Settings.Default.Save();
                }
                else
                {
                    Settings.Default.Reload();
                }

                // On an open wheel, the direction stored for its serial number is pushed to the device so a
                // change takes effect without reconnecting.
                if (Connected)
                {
                    EFWdll.EFW_ID serial;
                    EFWdll.GetSerialNumber(EFWInfo.ID, out serial);
                    string strKey = "";
                    // Each of the eight serial bytes becomes two lowercase hex digits. For
                    // example, bytes 0x0A, 0xFF start the key "0aff", and the full key is 16
                    // characters.
                    for (int i = 0; i < 8; i++)
                        strKey += string.Format("{0:x2}", serial.id[i]);
                    if (strKey == EFW.EMPTY_SN)
                        strKey = EFW.EMPTY_SN;
                    bool bUnid = Convert.ToBoolean(ini.readValue(strKey, "Unidirectional"));
                    EFWdll.SetDirection(EFWInfo.ID, bUnid);
                }

            }
        }

        #endregion

        #region Private properties and methods

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                // DeviceType must be set before Register or Unregister so the entry is filed under
                // filter wheels.
                P.DeviceType = "FilterWheel";					//Requires Helper 5.0 or later
                if (bRegister)
                {
                    P.Register(driverID, driverDescription);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// This function registers the driver with the ASCOM Chooser and
        /// is called automatically whenever this class is registered for COM Interop.
        /// </summary>
        /// <param name="t">The type being registered.</param>
        /// <remarks>
        /// This function may be called multiple times.
        ///
        /// It does NOT register the driver for interop.  Even though this function looks
        /// like an Interop registration function,  it is not!  The actual registration for
        /// interop is done in the setup.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">The type being unregistered.</param>
        /// <remarks>
        /// This function may be called multiple times
        ///
        /// It does NOT unregister the driver for interop.  Even though this function looks
        /// like an Interop registration function,  it is not!  The actual registration for
        /// interop is done in the setup.
        /// </remarks>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);

        }
        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        public FilterWheel()
        {
        }

        #endregion
    }
}
