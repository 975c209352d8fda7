using System;
using System.Reflection;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.SolsaVex.BCSIIISerial
{
    /// <summary>
    /// The BCSIII safety monitor driver, with the members its clients call: SetupDialog opens the dialog with the
    /// driver's trace logger, and the port chosen there and the trace flag are kept in the ASCOM Profile; Connected
    /// and IsSafe go through the MeasurementManager that the dialog shares.
    /// </summary>
    public class SafetyMonitor
    {
        internal const string driverID = "ASCOM.SolsaVex.BCSIIISerial.SafetyMonitor";
        internal const string comPortProfileName = "COM Port";
        internal const string traceStateProfileName = "Trace Level";
        internal TraceLogger tl;
        private readonly MeasurementManager propMgr = MeasurementManager.getInstance();

        public SafetyMonitor()
        {
            tl = new TraceLogger("", "BCSIIISerial");
            using (Profile driverProfile = new Profile { DeviceType = "SafetyMonitor" })
            {
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, "false"));
                propMgr.comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, "");
            }
        }

        public void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm(tl, Assembly.GetExecutingAssembly().GetName()))
            {
                if (F.ShowDialog() != DialogResult.OK) return;
                using (Profile driverProfile = new Profile { DeviceType = "SafetyMonitor" })
                {
                    driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                    driverProfile.WriteValue(driverID, comPortProfileName, propMgr.comPort);
                }
            }
        }

        public string Name => "BCSIII";

        public bool Connected
        {
            get => propMgr.IsConnected;
            set
            {
                tl.LogMessage("Connected Set", value.ToString());
                if (value == propMgr.IsConnected) return;
                if (!value)
                {
                    propMgr.disconnect();
                    return;
                }
                propMgr.connect();
                if (!propMgr.IsConnected) throw new NotConnectedException(propMgr.lastError);
                tl.LogMessage("Connected Set", "BCSIII " + propMgr.serialNum + " on " + propMgr.comPort);
            }
        }

        /// <summary>Polls the sensor and checks its readings against its thresholds; false while not connected.</summary>
        public bool IsSafe
        {
            get
            {
                if (!propMgr.IsConnected) return false;
                propMgr.poll();
                if (!propMgr.IsInitialized) propMgr.PollThresholds();
                bool safe = propMgr.IsSafe;
                tl.LogMessage("IsSafe Get", safe.ToString());
                return safe;
            }
        }
    }
}
