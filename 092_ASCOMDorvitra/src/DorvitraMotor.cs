using System;
using System.Globalization;
using ASCOM.Utilities;

namespace ASCOM.Dorvitra
{
    /// <summary>
    /// The DorviTra DRO motor controller behind the focuser and the rotator, on the serial port that the
    /// setup dialog selects (the key). Each command is one line and gets one line back:
    /// N name, X highest position, S step size, P position (P&lt;n&gt; sets it), G&lt;n&gt; go to n, H halt,
    /// M moving (1/0), T temperature, C temperature compensation (C1/C0 sets it), F full compensation
    /// mode (1/0), K temperature coefficient in steps a degree, R reverse (R1/R0 sets it).
    /// </summary>
    internal class DorvitraMotor : IDisposable
    {
        private readonly string driverID;
        private readonly Serial serial = new Serial { Speed = SerialSpeed.ps9600, ReceiveTimeoutMs = 2000 };
        private readonly object sync = new object();
        private bool connected, reverse;

        public DorvitraMotor(string driverID, string key)
        {
            this.driverID = driverID;
            serial.PortName = key;
        }

        private string Ask(string command)
        {
            lock (sync)
            {
                serial.Transmit(command + "\n");
                string reply = serial.ReceiveTerminated("\n").Trim();
                SharedResources.tl.LogMessage(driverID, command + " -> " + reply);
                return reply;
            }
        }

        private int AskInt(string command) => int.Parse(Ask(command), CultureInfo.InvariantCulture);
        private double AskDouble(string command) => double.Parse(Ask(command), CultureInfo.InvariantCulture);

        /// <summary>Opening the port reads the motor's fixed values; closing it leaves them as they were.</summary>
        public bool Connected
        {
            get { return connected; }
            set
            {
                if (value == connected)
                    return;
                serial.Connected = value;
                if (value)
                {
                    Name = Ask("N");
                    MaxValue = AskInt("X");
                    StepSize = AskDouble("S");
                    FullTempComp = Ask("F") == "1";
                    TemperatureCoefficient = AskDouble("K");
                    reverse = Ask("R") == "1";
                }
                connected = value;
            }
        }

        public string Name { get; private set; }
        public int MaxValue { get; private set; }
        public double StepSize { get; private set; }
        public bool FullTempComp { get; private set; }
        public double TemperatureCoefficient { get; private set; }

        public int Position
        {
            get { return AskInt("P"); }
            set { Ask("P" + value.ToString(CultureInfo.InvariantCulture)); }
        }

        public void Move(int position) => Ask("G" + position.ToString(CultureInfo.InvariantCulture));

        public void Halt() => Ask("H");

        public bool IsMoving => Ask("M") == "1";

        public double Temperature => AskDouble("T");

        public bool TempComp
        {
            get { return Ask("C") == "1"; }
            set { Ask(value ? "C1" : "C0"); }
        }

        /// <summary>Kept by the controller, so it holds from one connection to the next.</summary>
        public bool Reverse
        {
            get { return reverse; }
            set { Ask(value ? "R1" : "R0"); reverse = value; }
        }

        public void Dispose() => serial.Dispose();
    }
}
