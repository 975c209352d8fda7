/*
 * Process-wide state shared by the driver's devices. It holds a lazily created trace logger, one
 * GlobalSettings object mirroring the ASCOM Profile, and a single Serial port that every device
 * talks through. Clients open the port with requestToConnect and release it with
 * requestToDisconnect. A set of client IDs serves as a reference count, so the port is configured
 * and opened for the first client only and closed when the last one leaves. Settings must already
 * be loaded with readProfileIfNecessary before connecting, because requestToConnect takes the port
 * name and speed from the in-memory object.
 */
using ASCOM.Utilities;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Settings = ASCOM.SelteDex.Properties.Settings;

namespace ASCOM.SelteDex
{
    /// <summary>
    /// In-memory copy of the driver settings. Each public field pairs with one Profile value name
    /// and one default string below, and the setup dialog and the connect logic use these fields,
    /// not the Profile.
    /// </summary>
    public class GlobalSettings
    {
        public string comPortName;
        public bool optBaud115200;
        public bool traceState;
        public bool autoSetTimeAfterConnect;
        public bool autoUnparkAfterConnect;
        public bool autoSynchToEncoders;
        public bool autoStartTrack;
        public bool supressSetTime;
        public bool supressSetGeoPosition;
        public bool supressUnpark;
        public bool supressPark;
        public bool supressDefinePark;
        /// <summary>
        /// Set after the first read, so later calls keep whatever the fields hold in memory,
        /// including edits made in the setup dialog.
        /// </summary>
        bool profileImported = false; // TRUE if all global settings are now in memory

        /// <summary>
        /// Every value is stored under this one Profile entry, so all devices served by the process
        /// share the same COM port and options.
        /// </summary>
        internal static string driverID = "ASCOM.SelteDex.Telescope"; // always refer to the telescope

        /// <summary>
        /// These are the Profile value names. Renaming one hides values saved under the old name,
        /// and reads then fall back to the matching default.
        /// </summary>
        internal static string profileNameComPort = "COM port";
        internal static string profileNameComBaudRate = "Baud rate";
        internal static string profileNameTraceState = "Trace state";
        internal static string profileNameAutoSetTimeAfterConnect = "Auto set time after connect";
        internal static string profileNameAutoUnparkAfterConnect = "Auto unpark after connect";
        internal static string profileNameAutoSyncToEncodersAfterConnect = "Auto sync to encoders after connect";
        internal static string profileNameAutoStartTrackAfterConnect = "Auto start tracking after connect";
        internal static string profileNameSupressSetTime = "Supress set time";
        internal static string profileNameSupressSetGeoPosition = "Supress geographic position";
        internal static string profileNameSupressUnpark = "Supress unpark";
        internal static string profileNameSupressPark = "Supress park";
        internal static string profileNameSupressDefinePark = "Supress define park";


        /// <summary>
        /// The defaults are strings because Profile.GetValue works with strings. They are parsed
        /// like stored values: "9600" leaves optBaud115200 false, and each "false" parses to false.
        /// </summary>
        internal static string defaultComPortName = "COM12";
        internal static string defaultComBaudRate = "9600";
        internal static string defaultTraceState = "false";
        internal static string defaultAutoSetTimeAfterConnect = "false";
        internal static string defaultAutoUnparkAfterConnect = "false";
        internal static string defaultAutoSyncToEncodersAfterConnect = "false";
        internal static string defaultAutoStartTrackAfterConnect = "false";
        internal static string defaultSupressSetTime = "false";
        internal static string defaultSupressSetGeoPosition = "false";
        internal static string defaultSupressUnpark = "false";
        internal static string defaultSupressPark = "false";
        internal static string defaultSupressDefinePark = "false";


        /// <summary>
        /// Saves every field under driverID in one Profile session. Booleans go through
        /// bool.ToString(), giving "True" or "False", which Convert.ToBoolean in
        /// readProfileIfNecessary parses back regardless of case.
        /// </summary>
        public void writeToProfile()
        {
            using (Profile profile = new ASCOM.Utilities.Profile())
            {
                // DeviceType is set before any write so that driverID is looked up among Telescope
                // entries.
                profile.DeviceType = "Telescope";
                profile.WriteValue(driverID, profileNameComPort, this.comPortName);
                // Only a flag is kept in memory, so the baud rate is stored as one of two literal
                // strings.
                if (optBaud115200)
                    profile.WriteValue(driverID, profileNameComBaudRate, "115200");
                else profile.WriteValue(driverID, profileNameComBaudRate, "9600");
                profile.WriteValue(driverID, profileNameTraceState, this.traceState.ToString());
                profile.WriteValue(driverID, profileNameAutoSetTimeAfterConnect, this.autoSetTimeAfterConnect.ToString());
                profile.WriteValue(driverID, profileNameAutoUnparkAfterConnect, this.autoUnparkAfterConnect.ToString());
                profile.WriteValue(driverID, profileNameAutoSyncToEncodersAfterConnect, this.autoSynchToEncoders.ToString());
                profile.WriteValue(driverID, profileNameAutoStartTrackAfterConnect, this.autoStartTrack.ToString());
                profile.WriteValue(driverID, profileNameSupressSetTime, this.supressSetTime.ToString());
                profile.WriteValue(driverID, profileNameSupressSetGeoPosition, this.supressSetGeoPosition.ToString());
                profile.WriteValue(driverID, profileNameSupressUnpark, this.supressUnpark.ToString());
                profile.WriteValue(driverID, profileNameSupressPark, this.supressPark.ToString());
                profile.WriteValue(driverID, profileNameSupressDefinePark, this.supressDefinePark.ToString());
            }
        }

        //
        // Read the global settings, but only once per process
        //
        public void readProfileIfNecessary()
        {
            // Only the first call reads the Profile. Later calls skip the read and never pick up
            // values changed outside this process.
            if (!profileImported)
            {
                using (Profile profile = new ASCOM.Utilities.Profile())
                {
                    profile.DeviceType = "Telescope";
                    // The empty subkey reads from the driver's main entry. When a value is
                    // missing, the default string given is used instead.
                    this.comPortName = profile.GetValue(driverID, profileNameComPort, string.Empty, defaultComPortName);
                    String portSpeedStr = profile.GetValue(driverID, profileNameComBaudRate, string.Empty, defaultComBaudRate);
                    this.optBaud115200 = false;
                    if (portSpeedStr != null)
                    {
                        // This is an exact match. "115200" sets the flag, while "9600", a null
                        // result or any other text such as "57600" leaves it false.
                        if (portSpeedStr.Equals("115200"))
                        {
                            this.optBaud115200 = true;
                        }
                    }
                    // Convert.ToBoolean accepts "True" or "false" in any case but throws
                    // FormatException on other text. A throw skips the flag assignment at the end,
                    // so the next call reads again, while fields assigned before the bad value
                    // keep their new values.
                    this.traceState = Convert.ToBoolean(profile.GetValue(driverID, profileNameTraceState, string.Empty, defaultTraceState));
                    this.autoSetTimeAfterConnect = Convert.ToBoolean(profile.GetValue(driverID, profileNameAutoSetTimeAfterConnect, string.Empty, defaultAutoSetTimeAfterConnect));
                    this.autoUnparkAfterConnect = Convert.ToBoolean(profile.GetValue(driverID, profileNameAutoUnparkAfterConnect, string.Empty, defaultAutoUnparkAfterConnect));
                    this.autoSynchToEncoders = Convert.ToBoolean(profile.GetValue(driverID, profileNameAutoSyncToEncodersAfterConnect, string.Empty, defaultAutoSyncToEncodersAfterConnect));
                    this.autoStartTrack = Convert.ToBoolean(profile.GetValue(driverID, profileNameAutoStartTrackAfterConnect, string.Empty, defaultAutoStartTrackAfterConnect));
                    this.supressSetTime = Convert.ToBoolean(profile.GetValue(driverID, profileNameSupressSetTime, string.Empty, defaultSupressSetTime));
                    this.supressSetGeoPosition = Convert.ToBoolean(profile.GetValue(driverID, profileNameSupressSetGeoPosition, string.Empty, defaultSupressSetGeoPosition));
                    this.supressUnpark = Convert.ToBoolean(profile.GetValue(driverID, profileNameSupressUnpark, string.Empty, defaultSupressUnpark));
                    this.supressPark = Convert.ToBoolean(profile.GetValue(driverID, profileNameSupressPark, string.Empty, defaultSupressPark));
                    this.supressDefinePark = Convert.ToBoolean(profile.GetValue(driverID, profileNameSupressDefinePark, string.Empty, defaultSupressDefinePark));
                }
            }
            // Reached only when the read finished without throwing or had already been done.
            profileImported = true;
        }
    }

    public static class SharedResources
    {
        /// <summary>
        /// Created on the first use of Logger. requestToDisconnect disposes it and sets it to null
        /// when the last client leaves, so the next access builds a new logger.
        /// </summary>
        private static TraceLogger traceLogger;

        public static TraceLogger Logger
        {
            get
            {
                if (traceLogger == null)
                {
                    // Always log LocalServer settings in its own file
                    traceLogger = new TraceLogger("", "SelteDex.LocalServer");
                }
                return traceLogger;
            }
        }

        private static GlobalSettings mglobalSettings;

        /// <summary>
        /// Creates the single settings object on first access without reading the Profile. Callers
        /// fill it through readProfileIfNecessary.
        /// </summary>
        public static GlobalSettings globalSettings
        {
            get
            {
                if (mglobalSettings == null)
                {
                    mglobalSettings = new GlobalSettings();
                }
                return mglobalSettings;
            }
        }

        public static object Properties { get; private set; }

        /// <summary>
        /// local object for thread synchronizatio
        /// </summary>
        private static readonly object lockObject = new object();

        /// <summary>
        /// The shared serial object all drivers have to use
        /// </summary>
        private static Serial s_sharedSerial = new Serial();

        /// <summary>
        /// The one Serial instance every device shares. Its port name, speed, timeout and handshake
        /// are set only in requestToConnect, while no client is registered.
        /// </summary>
        public static Serial SharedSerial
        {
            get { return s_sharedSerial; }
        }


        /// <summary>
        /// Reference count for the shared port. Because it is a set, a repeated connect from the
        /// same ID counts once and one disconnect removes it. Example: after clients 1 and 2
        /// connect the count is 2; when 1 disconnects it is 1 and the port stays open; when 2
        /// disconnects it is 0 and the port closes.
        /// </summary>
        private static HashSet<ulong> connectedClientIds = new HashSet<ulong>();

        /// <summary>
        /// Sends one command and reads the reply up to a newline. Without sending anything, it
        /// returns "" when the port is closed or the command is null or empty.
        /// </summary>
        public static string SendMessage(string command)
        {
            string result;
            // The lock spans the whole send-and-receive, so two SendMessage callers cannot
            // interleave their exchanges.
            lock (lockObject)
            {
                if ((SharedSerial.Connected) && (!string.IsNullOrEmpty(command)))
                {
                    Logger.LogMessage("LORDARIO_Multidriver", "Send Msg: " + command);
                    // Stale input is discarded first so leftover bytes are not taken as this
                    // command's reply.
                    SharedSerial.ClearBuffers();
                    SharedSerial.Transmit(command);
                    // Waits for the newline, bounded by the 2000 ms receive timeout set in
                    // requestToConnect.
                    result = SharedSerial.ReceiveTerminated("\n");
                    // Clearing again keeps bytes that arrive after the newline out of the next
                    // exchange.
                    SharedSerial.ClearBuffers();
                    return result;
                }
                else
                {
                    Logger.LogMessage("LORDARIO_Multidriver", "Not Connected or empty command to send: " + command);
                    return "";
                }
            }
        }

        /// <summary>
        /// Registers a client. Only the first client configures and opens the shared port; later
        /// clients are just added to the set and reuse the open port.
        /// </summary>
        public static void requestToConnect(ulong clientId)
        {
            // According to ASCOM Interface Standard 3.0
            // "If a driver offers multiple devices, the Connected property of client A, for instance, shalL only affect device A (and not other device(s) that client A may also be using).
            // "If the driver's Connected (x) property Is False, any settings must remain trackable through the Connected (x) property, therefore, drivers should keep track
            // of which client connected a device, and base the return value of any subsequent Connected(x) transactions on the requesting client.
            // "Maybe we should... abstain from connecting another client to any device if there already is one connected client requesting that device?"
            Logger.LogMessage("requestToConnect: ", "Count=" + connectedClientIds.Count + " [" + clientId + "]");
            if (connectedClientIds.Count == 0)
            {
                Logger.LogMessage("requestToConnect: ", "Opening connection...");
                lock (lockObject)
                {
                    try
                    {
                        // This only creates an empty object and does not read the Profile, so the
                        // port name is whatever was loaded earlier.
                        if (mglobalSettings == null)
                        {
                            mglobalSettings = new GlobalSettings();
                        }
                        SharedSerial.PortName = mglobalSettings.comPortName;
                        String speedString;
                        if (mglobalSettings.optBaud115200)
                        {
                            SharedSerial.Speed = SerialSpeed.ps115200; //115200
                            speedString = "115200";
                        }
                        else
                        {
                            SharedSerial.Speed = SerialSpeed.ps9600; //9600;
                            speedString = "9600";
                        }

                        SharedSerial.ReceiveTimeoutMs = 2000;
                        SharedSerial.Handshake = SerialHandshake.None;

                        // Opening the port can throw. The ID is added only after the open
                        // succeeds, so a failed open leaves the count at 0 and isConnected false,
                        // and the next request tries to open again.
                        SharedSerial.Connected = true;

                        connectedClientIds.Add(clientId);
                    }
                    catch (System.IO.IOException exeio)
                    {
                        // Each handled failure shows a blocking message box, and most also write a
                        // log entry. Exception types not caught here pass on to the caller.
                        Logger.LogMessage("SharedResources.Connected: ", "IOexception");
                        // Port in use or not ready
                        System.Windows.Forms.MessageBox.Show("LORDARIO_Multidriver Serial port not opened for " + SharedSerial.PortName, "Invalid port state", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        Logger.LogMessage("Serial port not opened", exeio.Message);
                    }
                    catch (UnauthorizedAccessException exeunauth)
                    {
                        // port exists?
                        System.Windows.Forms.MessageBox.Show("LORDARIO_Multidriver Access denied to serial port " + SharedSerial.PortName, "Access denied", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        Logger.LogMessage("Access denied to serial port", exeunauth.Message);
                    }
                    catch (ASCOM.DriverAccessCOMException exeascom)
                    {
                        System.Windows.Forms.MessageBox.Show("LORDARIO_Multidriver ASCOM driver exception: " + exeascom.Message, "ASCOM driver exception", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    catch (System.Runtime.InteropServices.COMException execom)
                    {
                        //ReadTimeout Exception:The Read operation timed out before any data was available in the read buffer.
                        System.Windows.Forms.MessageBox.Show("LORDARIO_Multidriver erial port read timeout for port " + SharedSerial.PortName, "Timeout", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        Logger.LogMessage("LORDARIO_Multidriver Serial port read timeout", execom.Message);

                    }
                }
            }
            else connectedClientIds.Add(clientId);
        }

        /// <summary>
        /// Removes the client and closes both the port and the logger once no IDs remain. Removing
        /// an ID that was never added is ignored, so an empty set still leads to closing.
        /// </summary>
        public static void requestToDisconnect(ulong clientId)
        {
            // Accessing Logger here also ensures traceLogger is not null when it is disposed
            // below.
            Logger.LogMessage("requestToDisconnect: ", "Count=" + connectedClientIds.Count + " [" + clientId + "]");
            connectedClientIds.Remove(clientId);
            // Are there still clients using the port?
            if (connectedClientIds.Count == 0)
            {
                Logger.LogMessage("requestToDisconnect: ", "closing connection...");
                // now really disconnect
                lock (lockObject)
                {
                    // The port is closed under the same lock as SendMessage, so closing cannot cut
                    // off an exchange in progress.
                    SharedSerial.Connected = false;
                    traceLogger.Enabled = false;

                    traceLogger.Dispose();
                    traceLogger = null;
                }
            }
        }

        /// <summary>
        /// Reports whether any client is registered, not the state of the port itself. After a
        /// failed open it returns false.
        /// </summary>
        public static bool isConnected()
        {
            return (connectedClientIds.Count > 0);
        }

    }
}
