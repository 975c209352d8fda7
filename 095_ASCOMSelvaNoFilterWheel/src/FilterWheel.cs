using ASCOM.DeviceInterface;
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace ASCOM.SelvaNo.FilterWheel
{
    /// <summary>
    /// ASCOM FilterWheel driver for the SelvaNo wheel, served by the local server. Every instance hands its calls
    /// on to the one static <see cref="FilterWheelHardware"/> and connects under an id of its own, so the wheel's
    /// port stays open while any client is connected.
    /// </summary>
    [ComVisible(true)]
    [Guid("e335a7ae-5acf-42c5-ac15-0ef1b27286a3")]
    [ProgId("ASCOM.SelvaNo.FilterWheel")]
    [ServedClassName("SelvaNo Filter Wheel")]
    [ClassInterface(ClassInterfaceType.None)]
    public class FilterWheel : ReferenceCountedObjectBase, IFilterWheelV2
    {
        /// <summary>ProgID of this class, read by the hardware class for its Profile entries and trace logger.</summary>
        internal static string DriverProgId = "";
        /// <summary>The served class name, shown as the driver's description.</summary>
        internal static string DriverDescription = "";

        private readonly Guid uniqueId = Guid.NewGuid(); // This instance's id in the hardware's list of connected clients
        private bool connectedState; // This instance's connected state

        public FilterWheel()
        {
            DriverProgId = Marshal.GenerateProgIdForType(GetType());
            DriverDescription = ((ServedClassNameAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ServedClassNameAttribute))).DisplayName;
            FilterWheelHardware.InitialiseHardware();
        }

        /// <summary>Wheel members need this client's connection; NotConnectedException tells it to connect first.</summary>
        private void CheckConnected(string member)
        {
            if (!connectedState) throw new NotConnectedException($"{DriverDescription} ({DriverProgId}) is not connected: {member}");
        }

        #region Common properties and methods

        public void SetupDialog() => FilterWheelHardware.SetupDialog();
        public ArrayList SupportedActions => FilterWheelHardware.SupportedActions;
        public string Action(string actionName, string actionParameters) => FilterWheelHardware.Action(actionName, actionParameters);
        public void CommandBlind(string command, bool raw) => FilterWheelHardware.CommandBlind(command, raw);
        public bool CommandBool(string command, bool raw) => FilterWheelHardware.CommandBool(command, raw);
        public string CommandString(string command, bool raw) => FilterWheelHardware.CommandString(command, raw);

        /// <summary>The shared hardware class stays alive for the other clients; this instance holds nothing.</summary>
        public void Dispose() { }

        public bool Connected
        {
            get => connectedState;
            set
            {
                if (value == connectedState) return;
                FilterWheelHardware.SetConnected(uniqueId, value);
                connectedState = value;
            }
        }

        public string Description => FilterWheelHardware.Description;
        public string DriverInfo => FilterWheelHardware.DriverInfo;
        public string DriverVersion => FilterWheelHardware.DriverVersion;
        public short InterfaceVersion => FilterWheelHardware.InterfaceVersion;
        public string Name => FilterWheelHardware.Name;

        #endregion

        #region IFilterWheel Implementation

        public int[] FocusOffsets { get { CheckConnected("FocusOffsets"); return FilterWheelHardware.FocusOffsets; } }
        public string[] Names { get { CheckConnected("Names"); return FilterWheelHardware.Names; } }

        public short Position
        {
            get { CheckConnected("Position"); return FilterWheelHardware.Position; }
            set { CheckConnected("Position"); FilterWheelHardware.Position = value; }
        }

        #endregion
    }
}
