/*
 * Drives a NiteCrawler focuser and its rotator over one shared serial port, with settings kept in
 * the ASCOM profile. Init loads the settings, SetConnected opens the port and reads firmware
 * details, and every device command passes through a locked CommandString that sends text ending
 * in '#' and reads a reply that also ends in '#'. Commands start with the Device number, so the
 * focuser and the rotator use the same port and the same command set. While connected, a
 * background thread polls the temperature once a second and keeps a moving average. When
 * compensation is on, it moves the focuser by the coefficient times the temperature change.
 */
using System;
using System.Collections.Generic;

using ASCOM;
using System.Collections;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System.Threading;
using System.Reflection;

namespace ASCOM.NiteCrawler
{
    public class NiteCrawlerHardware
    {
        // access to the serial port
        ASCOM.Utilities.Serial serial;

        /// <summary>
        /// Per-device connection flags: the port belongs to both devices, and these decide whether
        /// a disconnect may close it.
        /// </summary>
        bool focuserConnected;
        bool rotatorConnected;
        // private value that controls the "serial number" for trace purposes
        internal int Count { get; set; }

        // the persisted values
        internal string portName = "";

        // configuration of the focuser
        public double minTurns;
        public double maxTurns;
        public int focuserSteps = 94500;

        // range reversal flag
        bool reverse;
        /// <summary>
        /// Setting this writes the whole profile at once, not just the reverse flag.
        /// </summary>
        public bool Reverse { set { reverse = value; WriteProfile(); } get { return reverse; } }

        // correction for index errors or whatever
        float syncOffset;
        /// <summary>
        /// Like Reverse, setting this writes the whole profile at once.
        /// </summary>
        public float SyncOffset { set { syncOffset = value; WriteProfile(); } get { return syncOffset; } }

        // version telemetry
        public string firmwareVersion;
        public string focuserType;
        public string serialNumber;
        public string userText;

        // stpes per turn for the miniature rotator
        public NCType rotatorStepsPerTurn;

        // temperature compensation coefficient
        public int temperatureCoefficient;
        /// <summary>
        /// Smallest step difference between the last commanded focuser position and the new
        /// compensated one that triggers a move.
        /// </summary>
        internal int tempCompHysteresis;

        // the driver ID, used to retrieve profile values
        internal readonly string driverID;
        // the driver version
        public static Version driverVersion = Assembly.GetExecutingAssembly().GetName().Version;

        /// <summary>
        /// Static, so all instances share it: every transmit and receive pair is serialized, and
        /// the monitor thread's queries cannot interleave with client commands on the port.
        /// </summary>
        private static readonly object lockObject = new object();

        /// <summary>
        /// Reflects the shared port, so it reports true for either device as soon as one of them
        /// has opened the port.
        /// </summary>
        public bool IsConnected { get { return serial != null ? serial.Connected : false; } }

        public NiteCrawlerHardware(string hardwareId)
        {
            Count = 0;
            focuserConnected = false;
            rotatorConnected = false;
            driverID = hardwareId;
        }

        public enum Device { Focuser = 1, Rotator = 2 };
        /// <summary>
        /// The values are steps per turn for each rotator model; SetConnected picks one by matching
        /// the focuser type string.
        /// </summary>
        public enum NCType { WR25 = 374920, WR30 = 444080, WR35 = 505960 }

        /// <summary>
        /// Loads the persisted settings from the Focuser profile key, using the shown defaults.
        /// </summary>
        public void Init()
        {
            string id = "ASCOM." + driverID + ".Focuser";
            using (Profile profile = new Profile() { DeviceType = "Focuser" })
            {
                Log.trace.Enabled = profile.GetValue(id, "Trace", true);
                portName = profile.GetValue(id, "PortName", string.Empty, "");
                minTurns = profile.GetValue(id, "MinTurns", -0.5277777777777778);
                maxTurns = profile.GetValue(id, "MaxTurns", 0.5277777777777778);
                reverse = profile.GetValue(id, "Reverse", false);
                focuserSteps = profile.GetValue(id, "MaxSteps", 94580);
                syncOffset = profile.GetValue(id, "SyncOffset", 0f);
                temperatureCoefficient = profile.GetValue(id, "TemperatureCoefficient", 0);
                tempCompHysteresis = profile.GetValue(id, "TempCompHysteresis", 10);
                // Writes the field directly instead of using the TempCompOn setter, so loading
                // does not query the focuser position before a port exists.
                tempCompOn = profile.GetValue(id, "TempCompOn", false);
            }
            Log.Message("Init", "Driver version {0}", driverVersion);
        } // End Init()

        /// <summary>
        /// Saves every setting at once; it runs from the Reverse and SyncOffset setters and after
        /// the setup dialog is confirmed with OK.
        /// </summary>
        private void WriteProfile()
        {
            string id = "ASCOM." + driverID + ".Focuser";
            using (Profile profile = new Profile() { DeviceType = "Focuser" })
            {
                profile.WriteValue(id, "Trace", Log.trace.Enabled);
                profile.WriteValue(id, "PortName", portName);
                profile.WriteValue(id, "MinTurns", minTurns);
                profile.WriteValue(id, "MaxTurns", maxTurns);
                profile.WriteValue(id, "Reverse", reverse);
                profile.WriteValue(id, "SyncOffset", syncOffset);
                profile.WriteValue(id, "MaxSteps", focuserSteps);
                profile.WriteValue(id, "TemperatureCoefficient", temperatureCoefficient);
                profile.WriteValue(id, "TempCompHysteresis", tempCompHysteresis);
                profile.WriteValue(id, "TempCompOn", tempCompOn);
            }
        } // End WriteProfile()

        /// <summary>
        /// The form receives this instance and can change its fields, but they are saved only when
        /// the dialog returns OK. While the port is open, only a message box is shown.
        /// </summary>
        public void SetupDialog()
        {
            if (IsConnected)
            {
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
                return;
            }

            using (SetupDialogForm F = new SetupDialogForm(this))
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // update defaults
                    WriteProfile();
                }
            }
        } // End SetupDialog(}

        public void HaltMotor(Device device)
        {
            CommandString(device, "SQ");
        } // End HaltMotor()

        /// <summary>
        /// The controller answers 1 while the motor runs; any other number means it is stopped.
        /// </summary>
        public bool IsMoving(Device device)
        {
            return CommandRetry(device, "GM") == 1;
        } // End IsMoving()

        public int Position(Device device)
        {
            return CommandRetry(device, "GP");
        } // End Position(}

        /// <summary>
        /// SN sets the target and SM starts the move, so the order matters. Recording a focuser
        /// target in compensatedPosition makes the monitor's hysteresis check measure from the last
        /// commanded position, including manual moves.
        /// </summary>
        public void Move(Device device, int target)
        {
            if (device == Device.Focuser)
                compensatedPosition = target;
            CommandString(device, "SN", target);
            CommandString(device, "SM");
        } // End Move()

        public int Target(Device device)
        {
            return CommandRetry(device, "GN");
        } // End Target(}

        internal bool tempCompOn = false;
        /// <summary>
        /// Turning compensation on, even if it was already on, resets the baseline to the current
        /// averaged temperature and the focuser's current position, so later moves are relative to
        /// that moment. Only a real change is written to the profile.
        /// </summary>
        public bool TempCompOn
        {
            get { return tempCompOn; }
            set
            {
                Log.Message("TempCompOn", 
                    string.Format("set {0}, coefficient {1}", value, temperatureCoefficient));
                if (value != tempCompOn)
                {
                    tempCompOn = value;
                    string id = "ASCOM." + driverID + ".Focuser";
                    using (Profile profile = new Profile() { DeviceType = "Focuser" })
                    {
                        profile.WriteValue(id, "TempCompOn", tempCompOn);
                    }
                }
                if (tempCompOn)
                {
                    startTemperature = temperature;
                    compensatedPosition = startPosition = Position(Device.Focuser);
                }
            } // End set TempCompOn()
        } // End TempCompOn
        public double temperature;
        public int startPosition;
        private int compensatedPosition;
        private Thread temperatureMonitor;
        public double startTemperature;
        /// <summary>
        /// When true, compensation uses the absolute averaged temperature instead of its change
        /// from startTemperature.
        /// </summary>
        public bool fullTempComp = false;

        // Poll temperature and set focuser position if temp compensation is active.
        private void TemperatureMonitorTask()
        {
            // Holds up to 20 recent readings; sum is their running total, so the average needs no
            // re-summing.
            Queue<float> queue = new Queue<float>();
            var sum = 0f;
            Log.Message("TemperatureMonitorTask", "start");
            // Retries once a second until the focuser position can be read, so compensation starts
            // from a real baseline.
            while (true)
            {
                try
                {
                    startPosition = compensatedPosition = Position(Device.Focuser);
                    break;
                }
                catch (Exception ex)
                {
                    Log.Message("TemperatureMonitorTask", string.Format("Exception {0}", ex));
                    Thread.Sleep(1000);
                }
            }
            while (true)
            {
                Thread.Sleep(1000);
                // The thread keeps running after a disconnect and just idles until the port is
                // open again.
                if (!IsConnected)
                    continue;
                try
                {
                    // test temperature
                    int tempInt;
                    // The controller reports tenths of a degree: a reply of 215 becomes 21.5. A
                    // reply that does not parse skips the averaging but still runs compensation
                    // with the previous average.
                    if (int.TryParse(CommandString("GT"), out tempInt))
                    {
                        // This local holds the raw reading; the field this.temperature holds the
                        // smoothed average.
                        var temperature = (float)tempInt / 10f;
                        // somebody made up -100 degrees it seems
                        if (temperature < -50 || temperature > 50)
                        {
                            continue;
                        }
                        // The first accepted reading becomes the starting temperature for
                        // compensation.
                        if (queue.Count == 0)
                            startTemperature = temperature;
                        // Once 20 readings are held, the oldest is dropped before adding the new
                        // one. For example, with readings of 20.0 and a new 22.0, the average
                        // becomes (19 × 20.0 + 22.0) / 20 = 20.1.
                        if (queue.Count >= 20)
                        {
                            sum -= queue.Dequeue();
                        }
                        queue.Enqueue(temperature);
                        sum += temperature;
                        this.temperature = sum / queue.Count;
                    }

                    // Temp Compensation
                    if (tempCompOn)
                    {
                        var deltaT = this.temperature;
                        if (!fullTempComp)
                        {
                            deltaT -= startTemperature;
                        }
                        // Example: a coefficient of 50, a start of 20.0, an average of 21.5 and a
                        // start position of 10000 give deltaT 1.5 and pos 10000 + 75 = 10075. The
                        // cast to int truncates toward zero.
                        var pos = startPosition + (int)(temperatureCoefficient * deltaT);
                        Log.Message("TempCompMove",
                            string.Format("Ts {0}, dT {1}, Ps {2}, cp {3}", 
                            startTemperature, deltaT, startPosition, pos));
                        // With a hysteresis of 10, a new position 9 steps from the last commanded
                        // one is ignored; one 10 or more steps away is applied.
                        if (Math.Abs(compensatedPosition - pos) < tempCompHysteresis)
                            continue;

                        // Set new position
                        compensatedPosition = pos;

                        Log.Message("TempCompMove", 
                            string.Format("compensatedPosition {0}", compensatedPosition));
                        // Move with synchronous polling.
                        Move(Device.Focuser, compensatedPosition);
                        // Blocks this thread until the move ends, so no new temperature samples
                        // are taken during a compensation move.
                        do
                        {
                            Thread.Sleep(1000);
                        }
                        while (IsMoving(Device.Focuser));
                    } // End .. Temp Comp
                }
                catch (Exception ex)
                {
                    // Errors are logged and the loop keeps going, so one failed exchange does not
                    // stop monitoring.
                    Log.Message("TemperatureMonitorTask", string.Format("Exception {0}", ex));
                }
            }
        }

        /// <summary>
        /// Starts at most one monitor thread; a second connect while it is running does nothing.
        /// </summary>
        private void InitTemperatureMonitoring()
        {
            if (temperatureMonitor == null)
            {
                temperatureMonitor = new Thread(TemperatureMonitorTask);
                temperatureMonitor.IsBackground = true;
                temperatureMonitor.Start();
            }
        }
        /// <summary>
        /// Clearing the reference lets a later connect start a fresh thread.
        /// </summary>
        private void TerminateTemperatureMonitoring()
        {
            if (temperatureMonitor == null)
                return;
            temperatureMonitor.Abort();
            temperatureMonitor = null;
        }

        /// <summary>
        /// Tries the command three times (retries 0, 1 and 2), pausing 100 ms after each reply that
        /// is not an integer. It throws a DriverException with the last reply if none parses.
        /// </summary>
        private int CommandRetry(Device device, string command)
        {
            int retries = 0;
            string rstr = "";
            while (retries++ < 3)
            {
                rstr = CommandString(device, command);
                int rint;
                if (Int32.TryParse(rstr, out rint))
                    return rint;
                System.Threading.Thread.Sleep(100);
            }
            string message = Log.Issue("CommandRetry", "Invalid reply to {0}, last reply {1}", command, rstr);
            throw new DriverException(message);
        }

        /// <summary>
        /// Connect and disconnect are tracked per device, but both share one port. It returns early
        /// only when the requested state already matches both the port and that device's flag.
        /// </summary>
        public void SetConnected(Device device, bool value)
        {
            switch (device)
            {
                case Device.Focuser:
                    if (value == IsConnected && focuserConnected == value)
                        return;  // no change, so do nothing
                    break;
                case Device.Rotator:
                    if (value == IsConnected && rotatorConnected == value)
                        return;  // no change, so do nothing
                    break;
            }

            Log.Message("SetConnected", 
                        string.Format("{0}, Device {1}, Focuser {2}, Rotator {3}", 
                        value, device, focuserConnected, rotatorConnected));

            // Connect
            if (value)
            {
                // Attach to COM port (if not already attached)
                if (serial == null)
                {
                    // The port opens only for the first device to connect; the second device
                    // reuses it.
                    serial = new Serial()
                    {
                        PortName = portName,
                        Speed = SerialSpeed.ps57600,
                        ReceiveTimeout = 1,
                        Connected = true
                    };
                    Log.Message("SetConnected", "serial port " + portName);
                }

                // Negotiate
                try
                {
                    // These queries run on every connect, even when the port is already open, and
                    // refresh the stored firmware details.
                    firmwareVersion = CommandString("PV");
                    Log.Message("SetConnected", "Firmware version {0}", firmwareVersion);
                    serialNumber = CommandString("PS");
                    Log.Message("SetConnected", "Serial Number {0}", serialNumber);
                    userText = CommandString("PU");
                    Log.Message("SetConnected", "User Text {0}", userText);
                    focuserType = CommandString("PF");
                    Log.Message("SetConnected", "Focuser Type {0}", focuserType);
                    // Matches the size in the type string, such as "2.5", to pick steps per turn.
                    // An unknown type stores 0, which is not a named NCType member.
                    if (focuserType.Contains("2.5"))
                    {
                        rotatorStepsPerTurn = NCType.WR25;
                    }
                    else if (focuserType.Contains("3.0"))
                    {
                        rotatorStepsPerTurn = NCType.WR30;
                    }
                    else if (focuserType.Contains("3.5"))
                    {
                        rotatorStepsPerTurn = NCType.WR35;
                    }
                    else
                    {
                        rotatorStepsPerTurn = 0;
                    }
                }
                catch (Exception e)
                {
                    Log.Issue("SetConnected", string.Format("read error {0}", e));
                    // On a failure here the device flag is not set and the monitor does not start,
                    // but the port stays as it was.
                    throw;
                }

                switch (device)
                {
                    case Device.Rotator:
                        rotatorConnected = true;
                        break;
                    case Device.Focuser:
                        focuserConnected = true;
                        break;
                }

                // Init Temp Monitoring
                InitTemperatureMonitoring();
            }
            else // Disconnect
            {
                // The port closes and the monitor stops only when the other device is no longer
                // connected either.
                switch (device)
                {
                    case Device.Rotator:
                        rotatorConnected = false;
                        if (focuserConnected == false)
                        {
                            TerminateTemperatureMonitoring();
                            serial.Connected = false;
                            serial.Dispose();
                            serial = null;
                            Log.Message("SetConnected", "serial disposed");
                        }
                        break;
                    // Any value other than Rotator is treated as the focuser.
                    default:
                        focuserConnected = false;
                        if (rotatorConnected == false)
                        {
                            TerminateTemperatureMonitoring();
                            serial.Connected = false;
                            serial.Dispose();
                            serial = null;
                            Log.Message("SetConnected", "serial disposed");
                        }
                        break;
                }
            }
        }

        // clean up.
        internal void Dispose()
        {
            Log.Message("Dispose", string.Format("Focuser {0}, Rotator {1}", focuserConnected, rotatorConnected));
            SetConnected(Device.Focuser, false);
            SetConnected(Device.Rotator, false);
        }

        public void CheckConnected(string message)
        {
            if (IsConnected == false)
            {
                Log.Message("message", "not connected");
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Adds an eight-digit argument: Focuser, "SN" and 1234 give "1SN 00001234", and
        /// CommandString then appends '#'.
        /// </summary>
        private void CommandString(Device device, string command, int target)
        {
            var commandString = string.Format("{0}{1} {2:D8}", (int)device, command, target);
            CommandString(commandString);
        }

        /// <summary>
        /// Clears stale bytes, sends the command with '#' added, and waits for a reply ending in
        /// '#', which it removes. Errors are logged and rethrown to the caller.
        /// </summary>
        public string CommandString(string command)
        {
            try
            {
                lock (lockObject)
                {
                    Log.Message("CommandString", "send " + command + "#");
                    serial.ClearBuffers();
                    serial.Transmit(command + "#");

                    var rstr = serial.ReceiveTerminated("#");
                    Log.Message("CommandString", "receive " + rstr);

                    return rstr.TrimEnd('#');
                }
            }
            catch (Exception e)
            {
                Log.Issue("CommandString", string.Format("Error {0}", e));
                throw;
            }
        }

        /// <summary>
        /// Puts the device number before the command, so Focuser and "GP" become "1GP".
        /// </summary>
        private string CommandString(Device device, string command)
        {
            var commandString = string.Format(string.Format("{0}{1}", (int)device, command));
            var rstr = CommandString(commandString);
            return rstr;
        }
    } // End class NiteCrawlerHardware
} // End namespace
