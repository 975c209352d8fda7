/*
 * Static driver layer that loads and saves settings in the ASCOM profile, opens the shared Serial
 * connection and turns focuser and rotator requests into short text commands. Most commands are
 * the device number followed by a two-letter code. Numeric queries retry up to three times before
 * throwing DriverException. Init loads portName, which SetConnected passes to Serial before
 * connecting. Once the port is open, SetConnected reads the firmware version, serial number, user
 * text and focuser type, and picks rotatorStepsPerTurn from the type string.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Utilities;

namespace ASCOM.NiteCrawler
{
    internal static class NiteCrawler
    {
        internal static double minTurns;
        internal static double maxTurns;
        internal static string firmwareVersion;
        internal static string focuserType;
        internal static string serialNumber;
        internal static string userText;

        /// <summary>
        /// The numeric value is written as the first character of each command, so focuser commands
        /// start with "1" and rotator commands with "2".
        /// </summary>
        internal enum Device
        {
            Focuser = 1,
            Rotator = 2
        }
        /// <summary>
        /// These values are stored in rotatorStepsPerTurn, chosen in SetConnected from the focuser
        /// type reply.
        /// </summary>
        internal enum NCType
        {
            WR25 = 374920,
            WR30 = 444080,
            WR35 = 505960
        }

        internal static NCType rotatorStepsPerTurn;
        internal static readonly int focuserSteps = 94580;

        internal static bool reverse;

        internal static void Init()
        {
            using (Profile p = new Profile())
            {
                // The device type must be set before any read; WriteProfile uses the same type and
                // keys, so saved values load back here.
                p.DeviceType = "Focuser";
                Log.trace.Enabled = p.GetValue(driverID, "Trace", true);
                portName = p.GetValue(driverID, "PortName", string.Empty, "");
                minTurns = p.GetValue(driverID, "MinTurns", -0.5277777777777778);
                maxTurns = p.GetValue(driverID, "MaxTurns", 0.5277777777777778);
                reverse = p.GetValue(driverID, "Reverse", false);
            }
            Log.Message("Init", "Driver version {0}", driverVersion);
        }

        internal static void WriteProfile()
        {
            using (Profile p = new Profile())
            {
                p.DeviceType = "Focuser";
                p.WriteValue(driverID, "Trace", Log.trace.Enabled);
                p.WriteValue(driverID, "PortName", portName);
                p.WriteValue(driverID, "MinTurns", minTurns);
                p.WriteValue(driverID, "MaxTurns", maxTurns);
                p.WriteValue(driverID, "Reverse", reverse);
            }
        }

        // Show the driver's setup dialog
        internal static void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                var result = F.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // Only OK writes the current static values to the profile.
                    WriteProfile();       // Write new values to the registry
                }
            }
        }

        // abort the current motion
        internal static void HaltMotor(Device device)
        {
            CommandString(device, "SQ");
        }

        // is the indicated device moving?
        internal static bool IsMoving(Device device)
        {
            // A numeric reply other than 1 counts as not moving; non-numeric replies go through
            // CommandRetry's retries.
            return CommandRetry(device, "GM") == 1;
        }

        // get the current position of the indicated device
        internal static int Position(Device device)
        {
            return CommandRetry(device, "GP");
        }

        // move the indicated device to an absolute position in steps
        internal static void Move(Device device, int target)
        {
            // The target is sent first with SN, then SM is sent. For example, Move(Focuser, 1234)
            // sends "1SN 00001234" then "1SM".
            CommandString(device, "SN", target);
            CommandString(device, "SM");
        }

        // get the target position of the indicated device
        internal static int Target(Device device)
        {
            return CommandRetry(device, "GN");
        }

        // get the current temperature
        internal static double Temperature()
        {
            // "GT" carries no device prefix. The reply is in tenths, so "215" gives 21.5. Retry
            // counts and delays match CommandRetry.
            int retry = 0;
            string reply = "";
            while (retry++ < 3)
            {
                reply = CommandString("GT");
                int result = 0;
                if (Int32.TryParse(reply, out result))
                {
                    return (double)result / 10.0;
                }
                System.Threading.Thread.Sleep(100);
            }
            string mess = Log.Issue("Temperature", "Invalid reply to temperature request {0}", reply);
            throw new DriverException(mess);
        }

        // try a serial command until a number can be returned or the command fails 3 times in 100ms intervals
        private static int CommandRetry(Device device, string command)
        {
            // The test runs before the increment, so the loop makes three attempts. A 100 ms sleep
            // follows every failed parse, the last one included, and the last reply goes into the
            // exception text.
            int retry = 0;
            string reply = "";
            while (retry++ < 3)
            {
                reply = CommandString(device, command);
                int result = 0;
                if (Int32.TryParse(reply, out result)) return result;
                System.Threading.Thread.Sleep(100);
            }
            string mess = Log.Issue("CommandRetry", "Invalid reply to {0}, last reply {1}", command, reply);
            throw new DriverException(mess);
        }

        private static string driverID = "ASCOM.NiteCrawler.Focuser";
        internal static string portName = "";
        internal static Version driverVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;

        internal static void SetConnected(Int64 objectId, bool value)
        {
            // ComPort must be set first, because ConnectSerial reads it when it opens the port.
            Serial.ComPort = portName;
            Serial.SetConnected(objectId, value);
            // This also runs on a disconnect call while another client keeps the port open, so the
            // identification strings are read again then.
            if (Serial.IsConnected)
            {
                // now initialize the operating limits
                try
                {
                    firmwareVersion = Serial.CommandString("PV");
                    Log.Message("SetConnected", "Firmware version {0}", firmwareVersion);
                    serialNumber = Serial.CommandString("PS");
                    Log.Message("SetConnected", "Serial Number {0}", serialNumber);
                    userText = Serial.CommandString("PU");
                    Log.Message("Connected", "User Text {0}", userText);
                    focuserType = Serial.CommandString("PF");
                    Log.Message("Connected", "Focuser Type {0}", focuserType);
                    // Substrings are tested in order. A type that matches none sets 0, which is
                    // not a named NCType member.
                    if (focuserType.Contains("2.5")) rotatorStepsPerTurn = NCType.WR25;
                    else if (focuserType.Contains("3.0")) rotatorStepsPerTurn = NCType.WR30;
                    else if (focuserType.Contains("3.5")) rotatorStepsPerTurn = NCType.WR35;
                    else rotatorStepsPerTurn = 0;
                }
                catch (Exception ex)
                {
                    Log.Issue("SetConnected", "read error {0}", ex);
                    // The exception is rethrown after logging, but the client's entry in the
                    // connection table stays in place.
                    throw;
                }
            }
        }

        // check whether the focuser is connected and throw error if not
        internal static void CheckConnected(string message)
        {
            if (Serial.IsConnected) return;
            Log.Message("message", "not connected");
            throw new NotConnectedException(message);
        }

        // send a command with a formatted target to the controller
        private static void CommandString(Device device, string command, int target)
        {
            // Example: Rotator, "SN", 500 gives "2SN 00000500". D8 pads the target to eight
            // digits.
            string s = String.Format("{0}{1} {2:D8}", (int)device, command, target);
            CommandString(s);
        }

        // queue up a command and wait for the response, does all protocol but no error checking
        internal static string CommandString(string command)
        {
            try
            {
                // Serial.CommandString appends '#' to the command and strips trailing '#' from the
                // reply.
                return Serial.CommandString(command);
            }
            catch (Exception ex)
            {
                Log.Issue("CommandString", "Error {0}", ex);
                throw;
            }
        }

        private static string CommandString(Device device, string command)
        {
            // For example, Focuser with "GP" becomes "1GP".
            string s = String.Format("{0}{1}", (int)device, command);
            string result = CommandString(s);
            return result;
        }

    }
}
