using System;
using System.Collections;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.ralvoTix
{
    /// <summary>
    /// One rate of an axis, in degrees per second.
    /// </summary>
    [ComVisible(true), Guid("3c0e6a52-8f0d-4b7e-9d41-6a1f0e2b7c13"), ClassInterface(ClassInterfaceType.None)]
    public class Rate : IRate
    {
        internal Rate(double minimum, double maximum)
        {
            Minimum = minimum;
            Maximum = maximum;
        }

        public double Maximum { get; set; }
        public double Minimum { get; set; }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// The rates that MoveAxis turns into one of the mount's nine speeds (":SR1#" to ":SR9#"), in mount units of
    /// 1/240 degree per second: 1, 2, 8, 16, 64, 128, 256, 512 and the top speed of the model read on connect
    /// (1400 for models 45 and 46, else 900). The tertiary axis does not move and has none.
    /// </summary>
    [ComVisible(true), Guid("7d2b9e41-0c5a-4f38-b6e2-91a4d3c85f20"), ClassInterface(ClassInterfaceType.None)]
    public class AxisRates : IAxisRates, IEnumerable
    {
        private readonly TelescopeAxes axis;

        internal AxisRates(TelescopeAxes axis)
        {
            this.axis = axis;
        }

        private Rate[] Rates
        {
            get
            {
                if (axis == TelescopeAxes.axisTertiary) return new Rate[0];
                int top = Telescope.model == 45 || Telescope.model == 46 ? 1400 : 900;
                return Array.ConvertAll(new[] { 1, 2, 8, 16, 64, 128, 256, 512, top }, units => new Rate(units / 240.0, units / 240.0));
            }
        }

        public int Count
        {
            get { return Rates.Length; }
        }

        /// <summary>
        /// The index is 1-based, as the interface expects.
        /// </summary>
        public IRate this[int index]
        {
            get { return Rates[index - 1]; }
        }

        public IEnumerator GetEnumerator()
        {
            return Rates.GetEnumerator();
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// The tracking rates that TrackingRate sends as ":RT0#" to ":RT3#".
    /// </summary>
    [ComVisible(true), Guid("b58f0c7a-2e96-4d1b-8a3c-5f7e90d2a641"), ClassInterface(ClassInterfaceType.None)]
    public class TrackingRates : ITrackingRates, IEnumerable
    {
        private readonly DriveRates[] rates = { DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar, DriveRates.driveKing };

        public int Count
        {
            get { return rates.Length; }
        }

        /// <summary>
        /// The index is 1-based, as the interface expects.
        /// </summary>
        public DriveRates this[int index]
        {
            get { return rates[index - 1]; }
        }

        public IEnumerator GetEnumerator()
        {
            return rates.GetEnumerator();
        }

        public void Dispose()
        {
        }
    }
}
