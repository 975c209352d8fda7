using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.Hub
{
    /// <summary>
    /// The hub: one safety monitor made of the other SafetyMonitor drivers chosen in its setup dialog. Its state is
    /// static, shared with the dialog: the drivers the Profile lists, the rows chosen (ProgID, description, state
    /// "", "Idle" or "Connected"), kept in the Profile, and the hub's own instances of them while it is connected.
    /// Connecting the hub connects the rows left "Connected" in the dialog; it is safe while one or more
    /// of them are connected and each is safe.
    /// </summary>
    public class SafetyMonitor
    {
        internal const string driverID = "ASCOM.Hub.SafetyMonitor";
        internal const string traceStateProfileName = "Trace Level";
        internal const string numActiveProfileName = "Number of SafetyMonitors";
        internal static string driverVersionString = "Version " + Assembly.GetExecutingAssembly().GetName().Version.ToString(2);
        internal static TraceLogger tl = new TraceLogger("", "Hub");

        /// <summary>Rows of the dialog: as many as it has room for above the logo.</summary>
        internal static int numAvailableComboBoxes = 7;
        internal static int numAvailableSafetyMonitors;
        internal static int numActiveComboBoxes;
        /// <summary>ProgID and description of every SafetyMonitor that the Profile lists but the hub.</summary>
        internal static string[,] availableSubSafetyMonitors;
        internal static string[,] selectedSubSafetyMonitors = new string[numAvailableComboBoxes, 3];
        internal static DriverAccess.SafetyMonitor[] subSafetyMonitors = new DriverAccess.SafetyMonitor[numAvailableComboBoxes];
        /// <summary>False while the hub is connected: the dialog then shows the hub's own drivers and changes nothing.</summary>
        internal static bool canEdit = true;

        static SafetyMonitor()
        {
            using (Profile driverProfile = new Profile { DeviceType = "SafetyMonitor" })
            {
                var available = driverProfile.RegisteredDevices("SafetyMonitor").Cast<KeyValuePair>().Where(d => d.Key != driverID).ToList();
                numAvailableSafetyMonitors = available.Count;
                availableSubSafetyMonitors = new string[numAvailableSafetyMonitors, 2];
                for (int i = 0; i < numAvailableSafetyMonitors; i++)
                {
                    availableSubSafetyMonitors[i, 0] = available[i].Key;
                    availableSubSafetyMonitors[i, 1] = available[i].Value;
                }
            }
        }

        public SafetyMonitor()
        {
            ReadProfile();
        }

        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                if (F.ShowDialog() == DialogResult.OK)
                    WriteProfile();
            }
        }

        public string Name => "ASCOM SafetyMonitor Hub";

        public bool Connected
        {
            get { return !canEdit; }
            set
            {
                tl.LogMessage("Connected Set", value.ToString());
                if (value == Connected) return;
                if (!value)
                {
                    Release();
                    canEdit = true;
                    return;
                }
                try
                {
                    for (int i = 0; i < numActiveComboBoxes; i++)
                    {
                        if (selectedSubSafetyMonitors[i, 0] == "") continue;
                        subSafetyMonitors[i] = new DriverAccess.SafetyMonitor(selectedSubSafetyMonitors[i, 0]);
                        if (selectedSubSafetyMonitors[i, 2] == "Connected")
                        {
                            tl.LogMessage("Connected Set", "connecting " + selectedSubSafetyMonitors[i, 0]);
                            subSafetyMonitors[i].Connected = true;
                        }
                    }
                }
                catch (Exception)
                {
                    Release();
                    throw;
                }
                canEdit = false;
            }
        }

        /// <summary>Safe while the hub is connected, at least one of its drivers is, and each connected one is safe.</summary>
        public bool IsSafe
        {
            get
            {
                var connected = subSafetyMonitors.Where(m => m != null && m.Connected).ToList();
                bool isSafe = connected.Count > 0 && connected.All(m => m.IsSafe);
                tl.LogMessage("IsSafe Get", isSafe.ToString());
                return isSafe;
            }
        }

        // Disconnects and disposes the hub's own drivers.
        private static void Release()
        {
            for (int i = 0; i < numAvailableComboBoxes; i++)
            {
                if (subSafetyMonitors[i] == null) continue;
                if (subSafetyMonitors[i].Connected) subSafetyMonitors[i].Connected = false;
                subSafetyMonitors[i].Dispose();
                subSafetyMonitors[i] = null;
            }
        }

        internal static void ReadProfile()
        {
            using (Profile driverProfile = new Profile { DeviceType = "SafetyMonitor" })
            {
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, "false"));
                numActiveComboBoxes = Convert.ToInt32(driverProfile.GetValue(driverID, numActiveProfileName, string.Empty, "0"));
                for (int i = 0; i < numAvailableComboBoxes; i++)
                {
                    selectedSubSafetyMonitors[i, 0] = i < numActiveComboBoxes ? driverProfile.GetValue(driverID, "ProgID", i.ToString()) : "";
                    selectedSubSafetyMonitors[i, 1] = i < numActiveComboBoxes ? driverProfile.GetValue(driverID, "Description", i.ToString()) : "";
                    selectedSubSafetyMonitors[i, 2] = i < numActiveComboBoxes ? driverProfile.GetValue(driverID, "State", i.ToString()) : "";
                }
            }
        }

        internal static void WriteProfile()
        {
            using (Profile driverProfile = new Profile { DeviceType = "SafetyMonitor" })
            {
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, numActiveProfileName, numActiveComboBoxes.ToString());
                for (int i = 0; i < numActiveComboBoxes; i++)
                {
                    driverProfile.WriteValue(driverID, "ProgID", selectedSubSafetyMonitors[i, 0], i.ToString());
                    driverProfile.WriteValue(driverID, "Description", selectedSubSafetyMonitors[i, 1], i.ToString());
                    driverProfile.WriteValue(driverID, "State", selectedSubSafetyMonitors[i, 2], i.ToString());
                }
            }
        }
    }
}
