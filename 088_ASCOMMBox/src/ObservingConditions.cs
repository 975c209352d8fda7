/*
 * Each driver instance keeps its own connected flag, while the link and the readings live in
 * SharedResources. Connecting copies the Profile's port into SharedResources and counts the
 * instance in; disconnecting counts it out. Every reading, TimeSinceLastUpdate and Action first
 * check this instance's flag, then refuse values still equal to their SharedResources sentinels
 * with ValueNotSetException.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.MBox
{
    /// <summary>
    /// The MBox weather box as an ObservingConditions driver, served by the local server. Every instance shares the
    /// one serial link of SharedResources, opened on the port kept in the Profile; the readings are the latest that
    /// the box sent. Its calibration goes through Action: SetTempOffset, SetPressOffset and SetHumidityOffset take
    /// the offset, GetCalibrationData asks the box again and returns the offsets last received
    /// ("temperature,pressure,humidity").
    /// </summary>
    [Guid("6f0d3c2a-8b41-4e57-9a1c-0885b0c0a088")]
    [ProgId("ASCOM.MBox.ObservingConditions")]
    [ServedClassName("MBox ObservingConditions")]
    public class ObservingConditions : ReferenceCountedObjectBase
    {
        internal const string driverID = "ASCOM.MBox.ObservingConditions";
        internal const string comPortProfileName = "COM Port";
        internal const string comPortDefault = "COM1";
        /// <summary>
        /// Per instance, so the shared count in SharedResources sees each instance at most once,
        /// however often a client sets Connected.
        /// </summary>
        private bool connectedState;

        /// <summary>
        /// Asks for the port name and keeps it in the Profile.
        /// </summary>
        public void SetupDialog()
        {
            using (Profile driverProfile = new Profile { DeviceType = "ObservingConditions" })
            using (Form form = new Form { Text = "MBox Setup", ClientSize = new Size(250, 70), FormBorderStyle = FormBorderStyle.FixedDialog })
            {
                // The box shows the stored port, or COM1 when the Profile holds none.
                TextBox port = new TextBox { Name = "comPort", Bounds = new Rectangle(80, 10, 160, 20), Text = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault) };
                Button ok = new Button { Text = "OK", Bounds = new Rectangle(165, 40, 75, 23), DialogResult = DialogResult.OK };
                form.Controls.AddRange(new Control[] { new Label { Text = "COM Port", Bounds = new Rectangle(10, 13, 70, 20) }, port, ok });
                form.AcceptButton = ok;
                // Only OK writes the port; Cancel or closing the window leaves the Profile as it
                // was.
                if (form.ShowDialog() == DialogResult.OK)
                    driverProfile.WriteValue(driverID, comPortProfileName, port.Text);
            }
        }

        public bool Connected
        {
            get { return connectedState; }
            set
            {
                // Setting the current value again does nothing: two Connected = true calls from
                // one instance count one client, not two.
                if (value == connectedState)
                    return;
                // The port goes into SharedResources before the shared count changes, so the
                // shared side works with the Profile's current port.
                if (value)
                    using (Profile driverProfile = new Profile { DeviceType = "ObservingConditions" })
                        SharedResources.comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
                SharedResources.Connected = value;
                // Set last: if SharedResources.Connected throws, this instance still reads as
                // disconnected.
                connectedState = value;
            }
        }

        public string DriverInfo
        {
            get
            {
                string info = "MBox weather box ObservingConditions driver";
                // Firmware is added only while connected and once the box has reported a value
                // other than the sentinel.
                if (connectedState && SharedResources.SensorFirmware != SharedResources.invalid_firmware)
                    info += ", firmware " + SharedResources.SensorFirmware.ToString(CultureInfo.InvariantCulture);
                return info;
            }
        }

        public double Temperature => Reading("Temperature", SharedResources.SensorTemp, SharedResources.invalid_temperature);

        public double Pressure => Reading("Pressure", SharedResources.SensorPress, SharedResources.invalid_pressure);

        public double Humidity => Reading("Humidity", SharedResources.SensorHumidity, SharedResources.invalid_humidity);

        public double DewPoint => Reading("DewPoint", SharedResources.SensorDewpoint, SharedResources.invalid_dewpoint);

        public double TimeSinceLastUpdate(string PropertyName)
        {
            CheckConnected("TimeSinceLastUpdate");
            // A default DateTime means no reading has arrived yet; after one, the result is the
            // seconds elapsed on the local clock since it.
            if (SharedResources.LastSensorUpdate == new DateTime())
                throw new ValueNotSetException("TimeSinceLastUpdate");
            return (DateTime.Now - SharedResources.LastSensorUpdate).TotalSeconds;
        }

        public ArrayList SupportedActions => new ArrayList { "SetTempOffset", "SetPressOffset", "SetHumidityOffset", "GetCalibrationData" };

        public string Action(string actionName, string actionParameters)
        {
            CheckConnected(actionName);
            switch (actionName)
            {
                case "SetTempOffset":
                    SharedResources.SetTempOffset(Offset(actionName, actionParameters));
                    return "";
                case "SetPressOffset":
                    SharedResources.SetPressOffset(Offset(actionName, actionParameters));
                    return "";
                case "SetHumidityOffset":
                    SharedResources.SetHumidityOffset(Offset(actionName, actionParameters));
                    return "";
                case "GetCalibrationData":
                    SharedResources.GetCalibrationData();
                    // Only the temperature offset is tested against the sentinel; the reply is
                    // invariant-culture and comma-separated, so offsets 0.5, -1.2 and 3 come back
                    // as "0.5,-1.2,3".
                    if (SharedResources.SensorTempOffset == SharedResources.invalid_value)
                        throw new ValueNotSetException("GetCalibrationData (asked for)");
                    return string.Format(CultureInfo.InvariantCulture, "{0},{1},{2}",
                        SharedResources.SensorTempOffset, SharedResources.SensorPressOffset, SharedResources.SensorHumOffset);
                default:
                    throw new ActionNotImplementedException(actionName);
            }
        }

        private static double Offset(string actionName, string text)
        {
            double offset;
            // Invariant parsing takes a '.' decimal point, a sign and an exponent but no thousands
            // separators: "-0.5" gives -0.5, while "1,5" is refused as InvalidValueException.
            if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out offset))
                throw new InvalidValueException(actionName, text, "a number");
            return offset;
        }

        /// <summary>
        /// The latest reading, while connected and once the box has sent a valid one.
        /// </summary>
        private double Reading(string name, double value, double invalid)
        {
            CheckConnected(name);
            // An exact comparison with the sentinel: any other value, including zero, is returned
            // as a reading.
            if (value == invalid)
                throw new ValueNotSetException(name);
            return value;
        }

        private void CheckConnected(string name)
        {
            // Checks this instance's own flag, so one client's instance stays refused even while
            // others keep the shared link open.
            if (!connectedState)
                throw new NotConnectedException(name + ": not connected");
        }
    }
}
