/*
 * Exposes a multi-output power box as an ASCOM ISwitchV2 driver, publishing its outputs, dew
 * heater channels, USB ports and sensor readings as numbered switches. The driver talks to a local
 * UDP server using short ASCII text commands. Setting Connected sends a "P#" probe and picks a
 * model code of 0, 1 or 3 from the reply. It then reads an initial "PA" status and starts a
 * background thread that repeats the probe and the status read about once a second. GetSwitch and
 * GetSwitchValue answer from public fields cached by those reads, while SetSwitch and
 * SetSwitchValue send commands and, for boolean switches, update the cache themselves. Each UDP
 * exchange passes through one static semaphore, and the model code decides the meaning of every
 * switch id in each per-id method.
 */
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System;
using System.Collections;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Reflection;
using System.Timers;

namespace ASCOM.jalvanor
{
    //
    // Your driver's DeviceID is ASCOM.JalvaNor.Switch
    //
    // The Guid attribute sets the CLSID for ASCOM.DeviceName.Switch
    // The ClassInterface/None attribute prevents an empty interface called
    // _JalvaNor from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Switch Driver for JalvaNor.
    /// </summary>
    [Guid("5b8432ee-b65b-4ebc-8165-04f35928b602")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Switch : ISwitchV2
    {
        /// <summary>
        /// ASCOM DeviceID (COM ProgID) for this driver.
        /// The DeviceID is used by ASCOM applications to load the driver at runtime.
        /// </summary>
        internal static string driverID = "ASCOM.jalvanor.Switch";
        /// <summary>
        /// Driver description that displays in the ASCOM Chooser.
        /// </summary>
        private static string driverDescription = "Pegasus Astro Powerbox Switch";

        /// <summary>
        /// Profile value names and their defaults. ReadProfile reads them and WriteProfile writes
        /// them; the trace default "false" is parsed with Convert.ToBoolean.
        /// </summary>
        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Loaded from the Profile by ReadProfile and written back by WriteProfile.
        /// </summary>
        internal static string comPort; // Variables to hold the current device configuration

        /// <summary>
        /// Cached on/off states. They are filled from "PA" status replies when connecting and by
        /// the polling thread, and SetSwitch updates them after sending a command. GetSwitch reads
        /// only these fields and sends nothing to the device.
        /// </summary>
        public bool power1on;
        public bool power2on;
        public bool power3on;
        public bool power4on;
        /// <summary>
        /// For model 1 the USB hub switch is reported inverted: GetSwitch(6) returns the opposite
        /// of usbon, and SetSwitch stores the opposite of the requested state here.
        /// </summary>
        public bool usbon;
        public bool autodewon;
        public bool usb1on;
        public bool usb2on;
        public bool usb3on;
        public bool usb4on;
        public bool usb5on;
        public bool usb6on;

        /// <summary>
        /// Readings parsed from "PA" replies by the polling thread only, so they stay 0 until its
        /// first pass. If temp, hum or dp fails to parse, all three are set to 0; power is parsed
        /// only for models 1 and 3.
        /// </summary>
        public double hum;
        public double temp;
        public double dp;
        public double voltage;
        public double current;
        public int power;

        /// <summary>
        /// dew1 to dew3 are heater levels from the status reply, and GetSwitchValue returns them.
        /// model is 0 until a probe reply sets it to 0, 1 or 3, and every per-id method branches on
        /// it.
        /// </summary>
        public short dew1;
        public short dew2;
        public short dew3;
        public short model;

        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        private bool connectedState;

        /// <summary>
        /// Private variable to hold an ASCOM Utilities object
        /// </summary>
        private Util utilities;

        /// <summary>
        /// Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        /// </summary>
        private AstroUtils astroUtilities;

        /// <summary>
        /// Variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
        /// </summary>
        internal static TraceLogger tl;

        /// <summary>
        /// Static, with a count of 1, so UDP exchanges from client calls and from every polling
        /// thread of every instance run one at a time.
        /// </summary>
        private static SemaphoreSlim _sem = new SemaphoreSlim(1);
        /// <summary>
        /// Starts at 21 and changes only inside the MaxSwitch getter, which sets it from model.
        /// Validate checks ids against it, so until MaxSwitch is read, any id from 0 to 20 passes
        /// validation whatever the model.
        /// </summary>
        private short numSwitch = 21;

        //
        // Constructor - Must be public for COM registration!
        //
        public Switch()
        {
            // Created before ReadProfile because ReadProfile sets tl.Enabled from the Profile. tl
            // is static, so each new instance replaces the logger that all instances use.
            tl = new TraceLogger("", "pegasus_switch");
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            tl.LogMessage("Switch", "Starting initialisation");

            // A new instance starts disconnected; connecting happens only through the Connected
            // setter.
            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            tl.LogMessage("Switch", "Completed initialisation");
        }


        //
        // PUBLIC COM INTERFACE ISwitchV2 IMPLEMENTATION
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
            // consider only showing the setup dialog if not connected
            // or call a different dialog if connected
            if (IsConnected)
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK", "Pegasus Astro - ASCOM Powerbox Switch",
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);

            // The form is disposed when the using block ends. Only an OK result writes the current
            // static settings to the Profile.
            using (SetupDialogForm F = new SetupDialogForm())
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        /// <summary>
        /// No custom actions are listed, which matches Action throwing for every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            // LogMessage passes the text through string.Format, so actionName and actionParameters
            // fill {0} and {1}.
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            // The command is sent through CommandString and its reply ignored, then
            // MethodNotImplementedException is thrown. The caller gets an exception even though
            // the datagram was sent.
            CheckConnected("CommandBlind");
            this.CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            // Same pattern as CommandBlind: the reply is stored in ret and then
            // MethodNotImplementedException is thrown.
            CheckConnected("CommandBool");
            string ret = CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            // Sends one ASCII command as a single datagram to a fixed local UDP endpoint and
            // returns the ASCII reply. The raw flag is not used. The connection check sits outside
            // the try, so NotConnectedException reaches the caller instead of becoming "0".
            CheckConnected("CommandString");
            // Records whether Wait succeeded, so that finally releases only a slot this call
            // actually holds.
            bool acquired = false;
            try
            {
                // Waits up to 1500 ms for the shared semaphore. If the wait times out, acquired
                // stays false and the exchange still goes ahead without holding it.
                acquired = _sem.Wait(1500);

                // A new client for each call, with 1000 ms limits on both send and receive.
                UdpClient udpClient = new UdpClient();
                udpClient.Client.SendTimeout = 1000;
                udpClient.Client.ReceiveTimeout = 1000;

                IPEndPoint remoteEndPoint = new IPEndPoint(IPAddress.Parse("127.0.0.1"), 45000);
                // Connecting the UDP socket fixes the remote endpoint, so Send needs no address
                // and Receive accepts datagrams only from that endpoint.
                udpClient.Connect(remoteEndPoint);
                Byte[] sendBytes = Encoding.ASCII.GetBytes(command);
                udpClient.Send(sendBytes, sendBytes.Length);

                // Blocks for up to the 1000 ms receive timeout. A timeout raises SocketException,
                // which the catch below turns into "0".
                var serverResponse = udpClient.Receive(ref remoteEndPoint);
                var receivedString = Encoding.ASCII.GetString(serverResponse);

                udpClient.Close();
                return receivedString;
            }
            catch
            {
                // Any failure inside the try, such as a timeout or a socket error, comes back as
                // "0". In the probe, "0" matches no model reply. In status parsing, "0".Split(':')
                // gives one field, so indexing field 7 or above throws IndexOutOfRangeException.
                return "0";
            }
            finally
            {
                // Releases only when this call took the slot, so a timed-out wait never raises the
                // semaphore count above 1.
                if (acquired)
                    _sem.Release();
            }
        }

        /// <summary>
        /// Disables and disposes the static trace logger and both utility objects, then clears all
        /// three references.
        /// </summary>
        public void Dispose()
        {
            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        public bool Connected
        {
            get
            {
                // Reports only the local flag; the device is not contacted.
                tl.LogMessage("Connected Get", IsConnected.ToString());
                return IsConnected;
            }
            set
            {
                tl.LogMessage("Connected Set", value.ToString());
                // Setting the state it already has returns at once without sending anything.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    tl.LogMessage("Connected Set", "Connected to UDP server");
                    // Set to true before the probe because CommandString calls CheckConnected and
                    // would otherwise throw NotConnectedException.
                    connectedState = true;

                    try
                    {
                        // The probe reply picks the model. A reply containing "PPB" anywhere gives
                        // 0, exactly "UPB_OK" gives 1 and exactly "UPB2_OK" gives 3. For example,
                        // "UPB2_OK" sets model to 3, and MaxSwitch then reports 21.
                        string firstLetter = CommandString("P#", true);
                        if (firstLetter.Contains("PPB"))
                        {
                            connectedState = true;
                            model = 0;
                        }
                        else if (firstLetter == "UPB_OK")
                        {
                            connectedState = true;
                            model = 1;
                        }
                        else if (firstLetter == "UPB2_OK")
                        {
                            connectedState = true;
                            model = 3;
                        }
                        else
                        {
                            // An unrecognised reply, including "0" from a failed exchange, clears
                            // the flag but leaves model at its old value. Since model is always 0,
                            // 1 or 3, one status branch below still runs. Its CommandString call
                            // then throws NotConnectedException, which the catch rethrows, so the
                            // setter fails.
                            connectedState = false;
                        }
                    }
                    catch
                    {
                        connectedState = false;
                    }

                    // Initial status read. The reply is split on ':' and fields are taken by
                    // position for each model. A missing field or a flag string that is too short
                    // throws IndexOutOfRangeException; the catch clears the connection and passes
                    // the exception on.
                    try
                    {
                    if (model == 0)
                    {
                        // Model 0 layout: the first characters of fields 7 and 8 give outputs 1
                        // and 2, and the first character of field 11 gives auto dew. Any character
                        // other than "1" counts as off.
                        string status = CommandString("PA", true);
                        string[] stat = status.Split(':');
                        string power1 = new string(stat[7].ToCharArray()[0], 1);
                        string power2 = new string(stat[8].ToCharArray()[0], 1);
                        if (string.Equals(power1, "1", StringComparison.Ordinal))
                        { power1on = true; }
                        else { power1on = false; }

                        if (string.Equals(power2, "1", StringComparison.Ordinal))
                        { power2on = true; }
                        else { power2on = false; }

                        // Takes only the first character, so a field such as "10" still counts as
                        // on.
                        string auto = new string(stat[11].ToCharArray()[0], 1);

                        if (string.Equals(auto, "1", StringComparison.Ordinal))
                        { autodewon = true; }
                        else { autodewon = false; }
                    }
                    if (model == 1)
                    {
                        // Model 1 layout: field 8 must hold at least four flag characters, one per
                        // output. For example, "1010" sets outputs 1 and 3 on and outputs 2 and 4
                        // off.
                        string status = CommandString("PA", true);
                        string[] stat = status.Split(':');
                        char[] powerFlags = stat[8].ToCharArray();
                        string power1 = new string(powerFlags[0], 1);
                        string power2 = new string(powerFlags[1], 1);
                        string power3 = new string(powerFlags[2], 1);
                        string power4 = new string(powerFlags[3], 1);

                        if (string.Equals(power1, "1", StringComparison.Ordinal))
                        { power1on = true; }
                        else { power1on = false; }

                        if (string.Equals(power2, "1", StringComparison.Ordinal))
                        { power2on = true; }
                        else { power2on = false; }

                        if (string.Equals(power3, "1", StringComparison.Ordinal))
                        { power3on = true; }
                        else { power3on = false; }

                        if (string.Equals(power4, "1", StringComparison.Ordinal))
                        { power4on = true; }
                        else { power4on = false; }

                        // The first character of field 9 is the USB hub flag. It is stored as is
                        // here and inverted only when GetSwitch reports it.
                        string usb = new string(stat[9].ToCharArray()[0], 1);

                        if (string.Equals(usb, "1", StringComparison.Ordinal))
                        { usbon = true; }
                        else { usbon = false; }

                        // For model 1, auto dew is at field 19, so the reply needs at least 20
                        // fields.
                        string auto = new string(stat[19].ToCharArray()[0], 1);

                        if (string.Equals(auto, "1", StringComparison.Ordinal))
                        { autodewon = true; }
                        else { autodewon = false; }
                    }
                    if (model == 3)
                    {
                        // Model 3 layout: same output flags as model 1, but field 9 holds six
                        // per-port USB flags and auto dew moves to field 21.
                        string status = CommandString("PA", true);
                        string[] stat = status.Split(':');
                        char[] powerFlags = stat[8].ToCharArray();
                        string power1 = new string(powerFlags[0], 1);
                        string power2 = new string(powerFlags[1], 1);
                        string power3 = new string(powerFlags[2], 1);
                        string power4 = new string(powerFlags[3], 1);

                        if (string.Equals(power1, "1", StringComparison.Ordinal))
                        { power1on = true; }
                        else { power1on = false; }

                        if (string.Equals(power2, "1", StringComparison.Ordinal))
                        { power2on = true; }
                        else { power2on = false; }

                        if (string.Equals(power3, "1", StringComparison.Ordinal))
                        { power3on = true; }
                        else { power3on = false; }

                        if (string.Equals(power4, "1", StringComparison.Ordinal))
                        { power4on = true; }
                        else { power4on = false; }
                        // Field 9 must have at least six characters. For example, "110000" turns
                        // on USB ports 1 and 2 only.
                        char[] usbFlags = stat[9].ToCharArray();
                        string usb1 = new string(usbFlags[0], 1);
                        string usb2 = new string(usbFlags[1], 1);
                        string usb3 = new string(usbFlags[2], 1);
                        string usb4 = new string(usbFlags[3], 1);
                        string usb5 = new string(usbFlags[4], 1);
                        string usb6 = new string(usbFlags[5], 1);

                        if (string.Equals(usb1, "1", StringComparison.Ordinal))
                        { usb1on = true; }
                        else { usb1on = false; }

                        if (string.Equals(usb2, "1", StringComparison.Ordinal))
                        { usb2on = true; }
                        else { usb2on = false; }

                        if (string.Equals(usb3, "1", StringComparison.Ordinal))
                        { usb3on = true; }
                        else { usb3on = false; }

                        if (string.Equals(usb4, "1", StringComparison.Ordinal))
                        { usb4on = true; }
                        else { usb4on = false; }

                        if (string.Equals(usb5, "1", StringComparison.Ordinal))
                        { usb5on = true; }
                        else { usb5on = false; }

                        if (string.Equals(usb6, "1", StringComparison.Ordinal))
                        { usb6on = true; }
                        else { usb6on = false; }

                        // Model 3 needs at least 22 fields for this index.
                        string auto = new string(stat[21].ToCharArray()[0], 1);

                        if (string.Equals(auto, "1", StringComparison.Ordinal))
                        { autodewon = true; }
                        else { autodewon = false; }
                    }
                    }
                    catch
                    {
                        // A failed initial read leaves the driver disconnected, and the polling
                        // thread is not started.
                        connectedState = false;
                        throw;
                    }

                    // The polling thread starts only after the initial read succeeds. Each
                    // successful connect starts a new thread, which stops once connectedState is
                    // false.
                    timer();
                    return;
                }
                else
                {
                    // Disconnecting only clears the flag and sends nothing. The polling loop sees
                    // the change at its next check and ends.
                    connectedState = false;
                    tl.LogMessage("Connected Set", "Disconnecting from device");
                }
            }
        }

        public string Description
        {
            get
            {
                // Returns the static description also shown in the ASCOM Chooser.
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                // Only the major and minor parts of the assembly version are used, formatted with
                // the invariant culture; build and revision are dropped.
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "Pegasus Astro Powerbox Switch. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // Same "Major.Minor" text as in DriverInfo, without the name prefix.
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // With no format arguments, LogMessage passes "2" through string.Format unchanged.
                LogMessage("InterfaceVersion Get", "2");
                // Converts the literal to the short value 2, the ISwitch interface version this
                // class implements.
                return Convert.ToInt16("2");
            }
        }

        public string Name
        {
            get
            {
                // A fixed name that does not depend on the detected model.
                string name = "Pegasus Powerbox Switch";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region ISwitchV2 Implementation

        public short MaxSwitch
        {
            get
            {
                // Logged before the update below, so the trace shows the count from the previous
                // read.
                tl.LogMessage("MaxSwitch Get", numSwitch.ToString());
                // Maps the model to a switch count: 0 gives 11, 1 gives 15, 3 gives 21. This
                // getter is the only place that changes numSwitch, so reading it is what sets the
                // range that Validate uses.
                if (model == 0)
                { numSwitch = 11; }
                else if (model == 1)
                { numSwitch = 15; }
                else if (model == 3)
                { numSwitch = 21; }
                return numSwitch;
            }
        }

        public string GetSwitchName(short id)
        {
            // Validate checks the id against numSwitch, which may still hold the count of an
            // earlier model.
            Validate("GetSwitchName", id);
            // Names come from a fixed table for each model, indexed by id in the same order as
            // MaxSwitch's counts. An id past the table returns "error" instead of throwing. For
            // example, id 15 with model 1 and numSwitch still at 21 returns "error".
            if (this.model == 0)
            {
                // Model 0: ids 0 and 1 are outputs, 2 and 3 dew channels, 4 auto dew, 5 to 9
                // readings and 10 the model entry.
                if (id == 0)
                { return "12V Outputs"; }
                else if (id == 1)
                { return "Adjustable or DSLR Output"; }
                else if (id == 2)
                { return "DewA"; }
                else if (id == 3)
                { return "DewB"; }
                else if (id == 4)
                { return "Auto Dew"; }
                else if (id == 5)
                { return "Temperature"; }
                else if (id == 6)
                { return "Humidity"; }
                else if (id == 7)
                { return "Dew Point"; }
                else if (id == 8)
                { return "Voltage"; }
                else if (id == 9)
                { return "Current"; }
                else if (id == 10)
                { return "Model"; }
                else return "error";
            }
            else if (this.model == 1)
            {
                // Model 1: ids 0 to 3 outputs, 4 and 5 dew, 6 the USB hub, 7 auto dew, 8 to 13
                // readings and 14 the model entry.
                if (id == 0)
                { return "Output #1"; }
                else if (id == 1)
                { return "Output #2"; }
                else if (id == 2)
                { return "Output #3"; }
                else if (id == 3)
                { return "Output #4"; }
                else if (id == 4)
                { return "Dew A"; }
                else if (id == 5)
                { return "Dew B"; }
                else if (id == 6)
                { return "USB Hub"; }
                else if (id == 7)
                { return "Auto Dew"; }
                else if (id == 8)
                { return "Temperature"; }
                else if (id == 9)
                { return "Humidity"; }
                else if (id == 10)
                { return "Dew Point"; }
                else if (id == 11)
                { return "Voltage"; }
                else if (id == 12)
                { return "Current"; }
                else if (id == 13)
                { return "Power"; }
                else if (id == 14)
                { return "Model"; }
                else return "error";
            }
            else if (this.model == 3)
            {
                // Model 3: ids 0 to 3 outputs, 4 to 6 dew, 7 to 12 single USB ports, 13 auto dew,
                // 14 to 19 readings and 20 the model entry.
                if (id == 0)
                { return "Output #1"; }
                else if (id == 1)
                { return "Output #2"; }
                else if (id == 2)
                { return "Output #3"; }
                else if (id == 3)
                { return "Output #4"; }
                else if (id == 4)
                { return "Dew A"; }
                else if (id == 5)
                { return "Dew B"; }
                else if (id == 6)
                { return "Dew C"; }
                else if (id == 7)
                { return "USB Hub Port 1"; }
                else if (id == 8)
                { return "USB Hub Port 2"; }
                else if (id == 9)
                { return "USB Hub Port 3"; }
                else if (id == 10)
                { return "USB Hub Port 4"; }
                else if (id == 11)
                { return "USB Hub Port 5"; }
                else if (id == 12)
                { return "USB Hub Port 6"; }
                else if (id == 13)
                { return "Auto Dew"; }
                else if (id == 14)
                { return "Temperature"; }
                else if (id == 15)
                { return "Humidity"; }
                else if (id == 16)
                { return "Dew Point"; }
                else if (id == 17)
                { return "Voltage"; }
                else if (id == 18)
                { return "Current"; }
                else if (id == 19)
                { return "Power"; }
                else if (id == 20)
                { return "Model"; }
                else return "error";
            }
            else return "error";
        }

        public void SetSwitchName(short id, string name)
        {
            // Validates the id first, so a bad id gives InvalidValueException; a valid id always
            // ends in MethodNotImplementedException.
            Validate("SetSwitchName", id);
            tl.LogMessage("SetSwitchName", string.Format("SetSwitchName({0}) = {1} - not implemented", id, name));
            throw new MethodNotImplementedException("SetSwitchName");
        }


        public string GetSwitchDescription(short id)
        {
            // Uses the same id layout as GetSwitchName, but an id past the table throws
            // MethodNotImplementedException instead of returning "error".
            Validate("GetSwitchDescription", id);
            if (this.model == 0)
            {
                if (id == 0)
                { return "DC 12V Outputs 1-4"; }
                else if (id == 1)
                { return "Adjustable / DSLR Output"; }
                else if (id == 2)
                { return "Dew Heater Channel A"; }
                else if (id == 3)
                { return "Dew Heater Channel B"; }
                else if (id == 4)
                { return "Automatic Control of Dew Heater Channels"; }
                else if (id == 5)
                { return "Ambient Temperature"; }
                else if (id == 6)
                { return "Relative Humidity %"; }
                else if (id == 7)
                { return "Dew Point"; }
                else if (id == 8)
                { return "Input DC Voltage"; }
                else if (id == 9)
                { return "Current of 12V Outputs in Amps"; }
                else if (id == 10)
                { return "Pocket Powerbox"; }
                else
                    throw new MethodNotImplementedException("GetSwitchDescription");
            }
            else if (this.model == 1)
            {
                if (id == 0)
                { return "DC 12V Output"; }
                else if (id == 1)
                { return "DC 12V Output"; }
                else if (id == 2)
                { return "DC 12V Output"; }
                else if (id == 3)
                { return "DC 12V Output"; }
                else if (id == 4)
                { return "Dew Heater Channel A"; }
                else if (id == 5)
                { return "Dew Heater Channel B"; }
                else if (id == 6)
                { return "USB Hub / Power for USB Ports 1-5"; }
                else if (id == 7)
                { return "Automatic Control of Dew Heater Channels"; }
                else if (id == 8)
                { return "Ambient Temperature"; }
                else if (id == 9)
                { return "Relative Humidity %"; }
                else if (id == 10)
                { return "Dew Point"; }
                else if (id == 11)
                { return "Input DC Voltage"; }
                else if (id == 12)
                { return "Total Current in Amps"; }
                else if (id == 13)
                { return "Power in Watts"; }
                else if (id == 14)
                { return "Ultimate Powerbox"; }
                else
                    throw new MethodNotImplementedException("GetSwitchDescription");
            }
            else if (this.model == 3)
            {
                if (id == 0)
                { return "DC 12V Output"; }
                else if (id == 1)
                { return "DC 12V Output"; }
                else if (id == 2)
                { return "DC 12V Output"; }
                else if (id == 3)
                { return "DC 12V Output"; }
                else if (id == 4)
                { return "Dew Heater Channel A"; }
                else if (id == 5)
                { return "Dew Heater Channel B"; }
                else if (id == 6)
                { return "Dew Heater Channel C"; }
                else if (id == 7)
                { return "USB Hub Port 1"; }
                else if (id == 8)
                { return "USB Hub Port 2"; }
                else if (id == 9)
                { return "USB Hub Port 3"; }
                else if (id == 10)
                { return "USB Hub Port 4"; }
                else if (id == 11)
                { return "USB Hub Port 5"; }
                else if (id == 12)
                { return "USB Hub Port 6"; }
                else if (id == 13)
                { return "Automatic Control of Dew Heater Channels"; }
                else if (id == 14)
                { return "Ambient Temperature"; }
                else if (id == 15)
                { return "Relative Humidity %"; }
                else if (id == 16)
                { return "Dew Point"; }
                else if (id == 17)
                { return "Input DC Voltage"; }
                else if (id == 18)
                { return "Total Current in Amps"; }
                else if (id == 19)
                { return "Power in Watts"; }
                else if (id == 20)
                { return "Ultimate Powerbox"; }
                else
                    throw new MethodNotImplementedException("GetSwitchDescription");
            }
            else
                throw new MethodNotImplementedException("GetSwitchDescription");
        }

        public bool CanWrite(short id)
        {
            Validate("CanWrite", id);

            // The log text says "default true" even when the result is false.
            tl.LogMessage("CanWrite", string.Format("CanWrite({0}) - default true", id));
            // The writable switches are the low ids up to the last control in each layout: 0 to 4
            // for model 0, 0 to 7 for model 1, 0 to 13 for model 3. Readings and the model entry
            // are read-only, and an unknown model allows nothing.
            if (this.model == 0)
            { if (id <= 4) { return true; } else { return false; } }
            else if (this.model == 1)
            { if (id <= 7) { return true; } else { return false; } }
            else if (this.model == 3)
            { if (id <= 13) { return true; } else { return false; } }
            else return false;
        }

        public void timer()
        {
            // The poll loop repeats the probe and the status read while connected, so the model
            // and all cached fields follow the device about once a second.
            var thread = new Thread(() =>
            {
                while (IsConnected)
                {
                    try
                    {
                        // Each pass repeats the probe with the same checks as the setter, in a
                        // different order. A failed or unrecognised reply clears connectedState,
                        // and the loop ends after this pass.
                        string firstLetter = CommandString("P#", true);
                        if (firstLetter == "UPB_OK")
                        {
                            {
                                connectedState = true;
                                model = 1;
                            }
                        }
                        else if (firstLetter == "UPB2_OK")
                        {
                            {
                                connectedState = true;
                                model = 3;
                            }
                        }
                        else if (firstLetter.Contains("PPB"))
                        {
                            {
                                connectedState = true;
                                model = 0;
                            }
                        }
                        else
                        {
                            connectedState = false;
                        }

                        // Model 0 fields: voltage 2, current 3, temperature 4, humidity 5, dew
                        // point 6, output flags 7 and 8, dew levels 9 and 10, auto dew 11.
                        if (model == 0)
                        {
                            string status = CommandString("PA", true);
                            string[] stat = status.Split(':');
                            string power1 = new string(stat[7].ToCharArray()[0], 1);
                            string power2 = new string(stat[8].ToCharArray()[0], 1);

                            if (string.Equals(power1, "1", StringComparison.Ordinal))
                            { power1on = true; }
                            else { power1on = false; }

                            if (string.Equals(power2, "1", StringComparison.Ordinal))
                            { power2on = true; }
                            else { power2on = false; }

                            string auto = new string(stat[11].ToCharArray()[0], 1);

                            if (string.Equals(auto, "1", StringComparison.Ordinal))
                            { autodewon = true; }
                            else { autodewon = false; }

                            // Dew levels are parsed with Convert.ToInt16, so non-integer text
                            // throws and skips the rest of this pass, including the readings
                            // below.
                            dew1 = Convert.ToInt16(stat[9]);
                            dew2 = Convert.ToInt16(stat[10]);

                            voltage = Convert.ToDouble(stat[2], CultureInfo.InvariantCulture);
                            tl.LogMessage("voltage", Convert.ToString(voltage));

                            // The raw model 0 current is divided by 65 and rounded to one decimal.
                            // For example, "130" gives 2.0 and "97" gives 1.4923, which rounds to
                            // 1.5.
                            current = Math.Round(Convert.ToDouble(stat[3], CultureInfo.InvariantCulture) / 65, 1);
                            tl.LogMessage("current", Convert.ToString(current));

                            // The inner try lets the environment readings fall back to 0 without
                            // losing the fields already parsed above.
                            try
                            {
                                temp = Convert.ToDouble(stat[4], CultureInfo.InvariantCulture);
                                tl.LogMessage("temp", Convert.ToString(temp));

                                // Parsed as UInt16, so text with a decimal part such as "45.5"
                                // throws FormatException. That zeroes all three readings,
                                // including a temp that was already parsed.
                                hum = Convert.ToUInt16(stat[5]);
                                tl.LogMessage("hum", Convert.ToString(hum));

                                dp = Convert.ToDouble(stat[6], CultureInfo.InvariantCulture);
                                tl.LogMessage("dp", Convert.ToString(dp));
                            }
                            catch
                            {
                                temp = 0;
                                tl.LogMessage("temp", Convert.ToString("Unreadable"));

                                hum = 0;
                                tl.LogMessage("hum", Convert.ToString("Unreadable"));

                                dp = 0;
                                tl.LogMessage("dp", Convert.ToString("Unreadable"));
                            }
                        }
                        if (model == 1)
                        {
                            // Model 1 fields: voltage 2, current 3 taken as is, power 4,
                            // temperature 5, humidity 6, dew point 7, output flags 8, USB hub 9,
                            // dew levels 10 and 11, auto dew 19.
                            string status = CommandString("PA", true);
                            string[] stat = status.Split(':');
                            char[] powerFlags = stat[8].ToCharArray();
                            string power1 = new string(powerFlags[0], 1);
                            string power2 = new string(powerFlags[1], 1);
                            string power3 = new string(powerFlags[2], 1);
                            string power4 = new string(powerFlags[3], 1);

                            if (string.Equals(power1, "1", StringComparison.Ordinal))
                            { power1on = true; }
                            else { power1on = false; }

                            if (string.Equals(power2, "1", StringComparison.Ordinal))
                            { power2on = true; }
                            else { power2on = false; }

                            if (string.Equals(power3, "1", StringComparison.Ordinal))
                            { power3on = true; }
                            else { power3on = false; }

                            if (string.Equals(power4, "1", StringComparison.Ordinal))
                            { power4on = true; }
                            else { power4on = false; }

                            string usb = new string(stat[9].ToCharArray()[0], 1);

                            if (string.Equals(usb, "1", StringComparison.Ordinal))
                            { usbon = true; }
                            else { usbon = false; }

                            string auto = new string(stat[19].ToCharArray()[0], 1);

                            if (string.Equals(auto, "1", StringComparison.Ordinal))
                            { autodewon = true; }
                            else { autodewon = false; }

                            dew1 = Convert.ToInt16(stat[10]);
                            dew2 = Convert.ToInt16(stat[11]);

                            voltage = Convert.ToDouble(stat[2], CultureInfo.InvariantCulture);
                            tl.LogMessage("voltage", Convert.ToString(voltage));

                            current = Convert.ToDouble(stat[3], CultureInfo.InvariantCulture);
                            tl.LogMessage("current", Convert.ToString(current));

                            // Convert.ToInt16 rejects decimal text, so a power value with a
                            // fractional part throws and ends this pass early.
                            power = Convert.ToInt16(stat[4]);
                            tl.LogMessage("power", Convert.ToString(power));

                            try
                            {
                                temp = Convert.ToDouble(stat[5], CultureInfo.InvariantCulture);
                                tl.LogMessage("temp", Convert.ToString(temp));

                                hum = Convert.ToUInt16(stat[6]);
                                tl.LogMessage("hum", Convert.ToString(hum));

                                dp = Convert.ToDouble(stat[7], CultureInfo.InvariantCulture);
                                tl.LogMessage("dp", Convert.ToString(dp));
                            }
                            catch
                            {
                                temp = 0;
                                tl.LogMessage("temp", Convert.ToString("Unreadable"));

                                hum = 0;
                                tl.LogMessage("hum", Convert.ToString("Unreadable"));

                                dp = 0;
                                tl.LogMessage("dp", Convert.ToString("Unreadable"));
                            }
                        }
                        if (model == 3)
                        {
                            // Model 3 uses the model 1 field positions, plus dew C at field 12,
                            // six USB port flags in field 9 and auto dew at field 21.
                            string status = CommandString("PA", true);
                            string[] stat = status.Split(':');
                            char[] powerFlags = stat[8].ToCharArray();
                            string power1 = new string(powerFlags[0], 1);
                            string power2 = new string(powerFlags[1], 1);
                            string power3 = new string(powerFlags[2], 1);
                            string power4 = new string(powerFlags[3], 1);

                            if (string.Equals(power1, "1", StringComparison.Ordinal))
                            { power1on = true; }
                            else { power1on = false; }

                            if (string.Equals(power2, "1", StringComparison.Ordinal))
                            { power2on = true; }
                            else { power2on = false; }

                            if (string.Equals(power3, "1", StringComparison.Ordinal))
                            { power3on = true; }
                            else { power3on = false; }

                            if (string.Equals(power4, "1", StringComparison.Ordinal))
                            { power4on = true; }
                            else { power4on = false; }

                            char[] usbFlags = stat[9].ToCharArray();
                            string usb1 = new string(usbFlags[0], 1);
                            string usb2 = new string(usbFlags[1], 1);
                            string usb3 = new string(usbFlags[2], 1);
                            string usb4 = new string(usbFlags[3], 1);
                            string usb5 = new string(usbFlags[4], 1);
                            string usb6 = new string(usbFlags[5], 1);

                            if (string.Equals(usb1, "1", StringComparison.Ordinal))
                            { usb1on = true; }
                            else { usb1on = false; }

                            if (string.Equals(usb2, "1", StringComparison.Ordinal))
                            { usb2on = true; }
                            else { usb2on = false; }

                            if (string.Equals(usb3, "1", StringComparison.Ordinal))
                            { usb3on = true; }
                            else { usb3on = false; }

                            if (string.Equals(usb4, "1", StringComparison.Ordinal))
                            { usb4on = true; }
                            else { usb4on = false; }

                            if (string.Equals(usb5, "1", StringComparison.Ordinal))
                            { usb5on = true; }
                            else { usb5on = false; }

                            if (string.Equals(usb6, "1", StringComparison.Ordinal))
                            { usb6on = true; }
                            else { usb6on = false; }

                            string auto = new string(stat[21].ToCharArray()[0], 1);

                            if (string.Equals(auto, "1", StringComparison.Ordinal))
                            { autodewon = true; }
                            else { autodewon = false; }

                            dew1 = Convert.ToInt16(stat[10]);
                            dew2 = Convert.ToInt16(stat[11]);
                            // The third dew channel exists only in this layout; dew3 keeps its
                            // last value under other models.
                            dew3 = Convert.ToInt16(stat[12]);

                            voltage = Convert.ToDouble(stat[2], CultureInfo.InvariantCulture);
                            tl.LogMessage("voltage", Convert.ToString(voltage));

                            current = Convert.ToDouble(stat[3], CultureInfo.InvariantCulture);
                            tl.LogMessage("current", Convert.ToString(current));

                            power = Convert.ToInt16(stat[4]);
                            tl.LogMessage("power", Convert.ToString(power));

                            try
                            {
                                temp = Convert.ToDouble(stat[5], CultureInfo.InvariantCulture);
                                tl.LogMessage("temp", Convert.ToString(temp));

                                hum = Convert.ToUInt16(stat[6]);
                                tl.LogMessage("hum", Convert.ToString(hum));

                                dp = Convert.ToDouble(stat[7], CultureInfo.InvariantCulture);
                                tl.LogMessage("dp", Convert.ToString(dp));
                            }
                            catch
                            {
                                temp = 0;
                                tl.LogMessage("temp", Convert.ToString("Unreadable"));

                                hum = 0;
                                tl.LogMessage("hum", Convert.ToString("Unreadable"));

                                dp = 0;
                                tl.LogMessage("dp", Convert.ToString("Unreadable"));
                            }
                        }
                    }
                    catch { }

                    // Waits one second between passes. Each pass can also take up to the UDP
                    // timeouts of its two exchanges.
                    System.Threading.Thread.Sleep(1000);
                }
            });
            // A background thread does not keep the process alive once foreground threads have
            // ended.
            thread.IsBackground = true;
            thread.Start();
        }

        public bool GetSwitch(short id)
        {
            // Returns cached booleans from the last status read or SetSwitch call. Dew channels,
            // readings and the model entry have no boolean state and return true.
            Validate("GetSwitch", id);
            if (this.model == 0)
            {
                if (id == 0)
                {
                    return power1on;
                }
                else if (id == 1)
                {
                    return power2on;
                }
                else if (id == 4)
                {
                    return autodewon;
                }
                else return true;
            }
            else if (this.model == 1)
            {
                if (id == 0)
                {
                    return power1on;
                }
                else if (id == 1)
                {
                    return power2on;
                }
                else if (id == 2)
                {
                    return power3on;
                }
                else if (id == 3)
                {
                    return power4on;
                }
                else if (id == 6)
                {
                    // Reports the inverse of usbon for the model 1 USB hub, matching the inverted
                    // value that SetSwitch stores.
                    if (usbon == true)
                    { return false; }
                    else { return true; }
                }
                else if (id == 7)
                {
                    return autodewon;
                }
                else return true;
            }
            else if (this.model == 3)
            {
                if (id == 0)
                {
                    return power1on;
                }
                else if (id == 1)
                {
                    return power2on;
                }
                else if (id == 2)
                {
                    return power3on;
                }
                else if (id == 3)
                {
                    return power4on;
                }
                else if (id == 7)
                {
                    return usb1on;
                }
                else if (id == 8)
                {
                    return usb2on;
                }
                else if (id == 9)
                {
                    return usb3on;
                }
                else if (id == 10)
                {
                    return usb4on;
                }
                else if (id == 11)
                {
                    return usb5on;
                }
                else if (id == 12)
                {
                    return usb6on;
                }
                else if (id == 13)
                {
                    return autodewon;
                }
                else return true;
            }
            else return true;
        }

        public void SetSwitch(short id, bool state)
        {
            // Validates the id, then CanWrite rejects read-only ids before anything is sent.
            Validate("SetSwitch", id);
            if (!CanWrite(id))
            {
                string message = string.Format("SetSwitch({0}) - Cannot Write", id);
                tl.LogMessage("SetSwitch", message);
                throw new MethodNotImplementedException(message);
            }
            // The branches are tried in order, and each matches an id together with a model
            // condition. ids 0 and 1 map to P1 and P2 for every model. The cache is updated
            // whatever CommandString returns, because a failed exchange gives "0" instead of
            // throwing.
            if (id == 0)
            {
                if (state)
                {
                    CommandString("P1:1", true);
                    power1on = true;
                }
                else
                {
                    CommandString("P1:0", true);
                    power1on = false;
                }
            }
            else if (id == 1)
            {
                if (state)
                {
                    CommandString("P2:1", true);
                    power2on = true;
                }
                else
                {
                    CommandString("P2:0", true);
                    power2on = false;
                }
            }
            else if (id == 2 && model > 0)
            {
                // For models 1 and 3, ids 2 and 3 are outputs 3 and 4, switched with P3 and P4
                // plus 1 or 0.
                if (state)
                {
                    CommandString("P3:1", true);
                    power3on = true;
                }
                else
                {
                    CommandString("P3:0", true);
                    power3on = false;
                }
            }
            else if (id == 3 && model > 0)
            {
                if (state)
                {
                    CommandString("P4:1", true);
                    power4on = true;
                }
                else
                {
                    CommandString("P4:0", true);
                    power4on = false;
                }
            }
            else if (id == 2 && model == 0)
            {
                // For model 0, ids 2 and 3 are dew channels. On sends the full level 255 and off
                // sends 0. No dew field is updated, so GetSwitchValue shows the new level only
                // after the next poll.
                if (state)
                {
                    CommandString("P3:255", true);
                }
                else
                {
                    CommandString("P3:0", true);
                }
            }
            else if (id == 3 && model == 0)
            {
                if (state)
                {
                    CommandString("P4:255", true);
                }
                else
                {
                    CommandString("P4:0", true);
                }
            }
            else if (id == 4 && model == 0)
            {
                // Model 0 auto dew uses PD with 1 or 0 and updates the cached flag.
                if (state)
                {
                    CommandString("PD:1", true);
                    autodewon = true;
                }
                else
                {
                    CommandString("PD:0", true);
                    autodewon = false;
                }
            }
            else if (id == 4 && model > 0)
            {
                // For models 1 and 3, ids 4 and 5 are dew channels A and B on P5 and P6, set to
                // 255 or 0.
                if (state)
                {
                    CommandString("P5:255", true);
                }
                else
                {
                    CommandString("P5:0", true);
                }
            }
            else if (id == 5 && model > 0)
            {
                if (state)
                {
                    CommandString("P6:255", true);
                }
                else
                {
                    CommandString("P6:0", true);
                }
            }
            else if (id == 6 && model == 3)
            {
                if (state)
                {
                    // This branch comes before the general id 6 branch below, so model 3 id 6 goes
                    // to dew channel C on P7 and the USB hub branch serves only model 1.
                    CommandString("P7:255", true);
                }
                else
                {
                    CommandString("P7:0", true);
                }
            }
            else if (id == 6 && model > 0)
            {
                if (state)
                {
                    // Model 1 USB hub: on sends PU:1 and stores usbon as false, keeping the
                    // inverted cache so that GetSwitch(6) returns true.
                    CommandString("PU:1", true);
                    usbon = false;
                }
                else
                {
                    CommandString("PU:0", true);
                    usbon = true;
                }
            }
            else if (id == 7 && model == 1)
            {
                if (state)
                {
                    // Model 1 auto dew sits at id 7, while model 0 uses id 4 and model 3 uses id
                    // 13.
                    CommandString("PD:1", true);
                    autodewon = true;
                }
                else
                {
                    CommandString("PD:0", true);
                    autodewon = false;
                }
            }
            else if (id == 7 && model == 3)
            {
                if (state)
                {
                    // For model 3, ids 7 to 12 switch single USB ports U1 to U6 with 1 or 0 and
                    // update the matching cached flags.
                    CommandString("U1:1", true);
                    usb1on = true;
                }
                else
                {
                    CommandString("U1:0", true);
                    usb1on = false;
                }
            }
            else if (id == 8 && model == 3)
            {
                if (state)
                {
                    CommandString("U2:1", true);
                    usb2on = true;
                }
                else
                {
                    CommandString("U2:0", true);
                    usb2on = false;
                }
            }
            else if (id == 9 && model == 3)
            {
                if (state)
                {
                    CommandString("U3:1", true);
                    usb3on = true;
                }
                else
                {
                    CommandString("U3:0", true);
                    usb3on = false;
                }
            }
            else if (id == 10 && model == 3)
            {
                if (state)
                {
                    CommandString("U4:1", true);
                    usb4on = true;
                }
                else
                {
                    CommandString("U4:0", true);
                    usb4on = false;
                }
            }
            else if (id == 11 && model == 3)
            {
                if (state)
                {
                    CommandString("U5:1", true);
                    usb5on = true;
                }
                else
                {
                    CommandString("U5:0", true);
                    usb5on = false;
                }
            }
            else if (id == 12 && model == 3)
            {
                if (state)
                {
                    CommandString("U6:1", true);
                    usb6on = true;
                }
                else
                {
                    CommandString("U6:0", true);
                    usb6on = false;
                }
            }
            else if (id == 13 && model == 3)
            {
                if (state)
                {
                    // Model 3 auto dew uses the same PD command as the other models.
                    CommandString("PD:1", true);
                    autodewon = true;
                }
                else
                {
                    CommandString("PD:0", true);
                    autodewon = false;
                }
            }
            else
            {
                // Any pair of id and model not matched above is logged and rejected.
                tl.LogMessage("SetSwitch", string.Format("SetSwitch({0}) = {1} - not implemented", id, state));
                throw new MethodNotImplementedException("SetSwitch");
            }
        }

        public double MaxSwitchValue(short id)
        {
            // The maximum is 255 for dew channels and 1 for every other id, readings included. The
            // three-argument Validate uses it, so SetSwitchValue accepts 0 to 255 for dew channels
            // and 0 to 1 elsewhere.
            Validate("MaxSwitchValue", id);
            if (this.model == 0)
            {
                if (id == 2) { return 255; }
                else if (id == 3) { return 255; }
                else return 1;
            }
            else if (this.model == 1)
            {
                if (id == 4) { return 255; }
                else if (id == 5) { return 255; }
                else return 1;
            }
            else if (this.model == 3)
            {
                if (id == 4) { return 255; }
                else if (id == 5) { return 255; }
                else if (id == 6) { return 255; }
                else return 1;
            }
            else return 1;
        }

        public double MinSwitchValue(short id)
        {
            // The minimum is 0 for every valid id.
            Validate("MinSwitchValue", id);
            return 0;
        }

        public double SwitchStep(short id)
        {
            // The step is 1 for every valid id. Validate does not check it, so fractional values
            // inside the range are accepted.
            Validate("SwitchStep", id);
            return 1;
        }

        public double GetSwitchValue(short id)
        {
            // Returns cached numeric fields by model and id. The model entry gives a fixed code: 0
            // for model 0, 1 for model 1, 2 for model 3. Boolean-only switches such as outputs
            // throw MethodNotImplementedException here.
            Validate("GetSwitchValue", id);
            if (this.model == 0)
            {
                if (id == 2)
                { return dew1; }
                else if (id == 3)
                { return dew2; }
                else if (id == 5)
                { return temp; }
                else if (id == 6)
                { return hum; }
                else if (id == 7)
                { return dp; }
                else if (id == 8)
                { return voltage; }
                else if (id == 9)
                { return current; }
                else if (id == 10)
                { return 0; }
                else
                    throw new MethodNotImplementedException("GetSwitchValue");
            }
            else if (this.model == 1)
            {
                if (id == 4)
                { return dew1; }
                else if (id == 5)
                { return dew2; }
                else if (id == 8)
                { return temp; }
                else if (id == 9)
                { return hum; }
                else if (id == 10)
                { return dp; }
                else if (id == 11)
                { return voltage; }
                else if (id == 12)
                { return current; }
                else if (id == 13)
                { return power; }
                else if (id == 14)
                { return 1; }
                else
                    throw new MethodNotImplementedException("GetSwitchValue");
            }
            else if (this.model == 3)
            {
                if (id == 4)
                { return dew1; }
                else if (id == 5)
                { return dew2; }
                else if (id == 6)
                { return dew3; }
                else if (id == 14)
                { return temp; }
                else if (id == 15)
                { return hum; }
                else if (id == 16)
                { return dp; }
                else if (id == 17)
                { return voltage; }
                else if (id == 18)
                { return current; }
                else if (id == 19)
                { return power; }
                else if (id == 20)
                { return 2; }
                else
                    throw new MethodNotImplementedException("GetSwitchValue");
            }
            else
                throw new MethodNotImplementedException("GetSwitchValue");
        }

        public void SetSwitchValue(short id, double value)
        {
            // Checks the id and then the value against MinSwitchValue and MaxSwitchValue before
            // anything is sent.
            Validate("SetSwitchValue", id, value);
            // CanWrite rejects read-only ids such as readings and the model entry.
            if (!CanWrite(id))
            {
                tl.LogMessage("SetSwitchValue", string.Format("SetSwitchValue({0}) - Cannot write", id));
                throw new ASCOM.MethodNotImplementedException(string.Format("SetSwitchValue({0}) - Cannot write", id));
            }
            // Only dew channels accept a value. The number goes straight into the command text, so
            // 128 on model 1 id 4 sends "P5:128". double.ToString uses the current culture for any
            // decimal separator. Other writable ids throw here and are set through SetSwitch.
            if (this.model == 0)
            {
                if (id == 2) { CommandString("P3:" + value.ToString(), true); }
                else if (id == 3) { CommandString("P4:" + value.ToString(), true); }
                else
                    throw new ASCOM.MethodNotImplementedException("SetSwitchValue");
            }
            else if (this.model == 1)
            {
                if (id == 4) { CommandString("P5:" + value.ToString(), true); }
                else if (id == 5) { CommandString("P6:" + value.ToString(), true); }
                else
                    throw new ASCOM.MethodNotImplementedException("SetSwitchValue");
            }
            else if (this.model == 3)
            {
                if (id == 4) { CommandString("P5:" + value.ToString(), true); }
                else if (id == 5) { CommandString("P6:" + value.ToString(), true); }
                else if (id == 6) { CommandString("P7:" + value.ToString(), true); }
                else
                    throw new ASCOM.MethodNotImplementedException("SetSwitchValue");
            }
            else
                throw new ASCOM.MethodNotImplementedException("SetSwitchValue");
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        private void Validate(string message, short id)
        {
            // Accepts ids from 0 to numSwitch - 1. For example, with numSwitch 15, id 15 is logged
            // and rejected with the range text "0 to 14".
            if (id < 0 || id >= numSwitch)
            {
                Switch.tl.LogMessage(message, string.Format("Switch {0} not available, range is 0 to {1}", id, numSwitch - 1));
                throw new InvalidValueException(message, id.ToString(), string.Format("0 to {0}", numSwitch - 1));
            }
        }

        private void Validate(string message, short id, double value)
        {
            // Checks the id first, so the value range comes only from valid ids. MinSwitchValue
            // and MaxSwitchValue then repeat the same id check.
            Validate(message, id);
            double min = MinSwitchValue(id);
            double max = MaxSwitchValue(id);
            // Both bounds are inclusive. For example, model 1 id 4 accepts 0 to 255, so 300 is
            // logged and rejected with InvalidValueException.
            if (value < min || value > max)
            {
                Switch.tl.LogMessage(message, string.Format("Value {1} for Switch {0} is out of the allowed range {2} to {3}", id, value, min, max));
                throw new ASCOM.InvalidValueException(message, value.ToString(), string.Format("Switch({0}) range {1} to {2}", id, min, max));
            }
        }

        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                // The Profile entry is keyed by driverID under the Switch device type. Unregister
                // removes it by driverID alone.
                P.DeviceType = "Switch";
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
        /// .NET calls these hooks when the assembly is registered or unregistered for COM. The Type
        /// argument is not used.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }


        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // Reflects only the flag set by the Connected setter and the polling thread; no
                // check reaches the device.
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // Used by CommandString, so every command exchange needs the connected flag to be set
            // first.
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Switch";
                // Convert.ToBoolean parses the stored text, for example "True" or "false". Any
                // other text throws FormatException, and because the constructor calls this
                // method, construction fails.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                // If no value is stored, the default text defined above is returned.
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Switch";
                // Writes the current trace flag and port as strings under the same names
                // ReadProfile reads.
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());

            }
        }

        /// <summary>
        /// Log helper function that takes identifier and message strings
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // message is a composite format string, so literal braces in it must be doubled even
            // when no arguments are given; otherwise string.Format throws FormatException.
            string msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
