using System;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.FenmeZo.Focuser
{
    /// <summary>
    /// The FenmeZo focuser driver, which the project does not hold: only the members that its setup dialog and the lens
    /// control window (032) call. All the clients that the local server serves share one link to the lens controller,
    /// opened by the first that connects and closed by the last. The controller's command set is not in the project
    /// either: a text line a command ("P" focus position, "R" aperture range, "A" with an f-number sets the aperture,
    /// "C" calibrates), answered with a line, as the stand-in controller does.
    /// </summary>
    [ComVisible(true), Guid("f79348cd-91d4-4192-8eec-8b2c965d25ae"), ProgId(DriverId), ServedClassName("FenmeZo Lens Controller"), ClassInterface(ClassInterfaceType.None)]
    public class Focuser : ReferenceCountedObjectBase, IDisposable
    {
        const string DriverId = "ASCOM.FenmeZo.Focuser";
        static readonly object gate = new object();
        static readonly TraceLogger tl = new TraceLogger("", "FenmeZo.Focuser") { Enabled = DeviceSettings.ReadTraceState("Focuser", DriverId) };
        static Serial port;
        static int connections;
        bool connected;

        public bool Connected
        {
            get { return connected; }
            set
            {
                lock (gate)
                {
                    if (value == connected) return;
                    if (value && connections == 0)
                    {
                        DeviceSettings.ReadComPort();
                        Serial opened = new Serial { PortName = DeviceSettings.ComPort, ReceiveTimeoutMs = 2000 };
                        opened.Connected = true;
                        port = opened;
                    }
                    connections += value ? 1 : -1;
                    connected = value;
                    if (connections == 0)
                    {
                        port.Connected = false;
                        port.Dispose();
                        port = null;
                    }
                    tl.LogMessage("Connected", value + ", clients connected: " + connections);
                }
            }
        }

        public int Position => int.Parse(Send("P"), CultureInfo.InvariantCulture);

        /// <summary>The lens control window's actions. It writes an f-number in the user's culture.</summary>
        public string Action(string actionName, string actionParameters)
        {
            switch (actionName)
            {
                case "GetConnectionCount":
                    return connections.ToString(CultureInfo.InvariantCulture);
                case "GetApertureRange":
                    return Send("R");
                case "SetAperture":
                    if (!double.TryParse(actionParameters, NumberStyles.Float, CultureInfo.CurrentCulture, out double fNumber))
                        throw new InvalidValueException("SetAperture", actionParameters, "an f-number");
                    Send("A" + fNumber.ToString(CultureInfo.InvariantCulture));
                    return "";
                case "Calibrate":
                    Send("C");
                    return "";
                default:
                    throw new ActionNotImplementedException(actionName);
            }
        }

        /// <summary>
        /// Hosted by its own program, the lens control window, the driver runs the dialog as a second process of it,
        /// started with "/setup", which shows it and ends with its result; any other client shows it in its own process.
        /// </summary>
        public void SetupDialog()
        {
            bool ownProgram = Assembly.GetEntryAssembly()?.GetName().Name == "ASCOMFenmeZoApp";
            if (ownProgram && Environment.GetCommandLineArgs().Skip(1).FirstOrDefault() != "/setup")
            {
                if (SetupDialogForm.TryShowExternalSetupDialog()) tl.Enabled = DeviceSettings.ReadTraceState("Focuser", DriverId);
            }
            else if ((ownProgram ? SetupDialogForm.RunSetupDialogApplication(tl) : SetupDialogForm.ShowSetupDialog(tl)) == DialogResult.OK)
                DeviceSettings.WriteTraceState("Focuser", DriverId, tl.Enabled);
        }

        public void Dispose() => Connected = false;

        // One command, one reply; the controller answers "ERR ..." to a command that it refuses.
        string Send(string command)
        {
            lock (gate)
            {
                if (!connected) throw new NotConnectedException();
                port.ClearBuffers();
                port.Transmit(command + "\n");
                string reply = port.ReceiveTerminated("\n").Trim();
                tl.LogMessage(command, reply);
                if (reply.StartsWith("ERR")) throw new DriverException(reply.Substring(3).Trim());
                return reply;
            }
        }
    }
}
