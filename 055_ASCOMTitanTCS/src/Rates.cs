using System;
using System.Collections;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.TitanTCS
{
    /// <summary>
    /// A range of axis rates, degrees per second.
    /// </summary>
    [ComVisible(false)]
    public class Rate : IRate
    {
        public Rate(double minimum, double maximum)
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
    /// The rates MoveAxis takes: one range from stop to the slew speed.
    /// </summary>
    [ComVisible(false)]
    public class AxisRates : IAxisRates, IEnumerable
    {
        public const double MaxRate = 3.0;   // degrees per second

        private readonly Rate[] rates;

        public AxisRates(TelescopeAxes axis)
        {
            // Every axis lists its range (the driver logs the first one); CanMoveAxis tells which move.
            rates = new Rate[] { new Rate(0.0, MaxRate) };
        }

        public int Count
        {
            get { return rates.Length; }
        }

        /// <summary>One-based, as ASCOM collections are.</summary>
        public IRate this[int index]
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

    /// <summary>
    /// The tracking rates that TrackingRate sends to the mount.
    /// </summary>
    [ComVisible(false)]
    public class TrackingRates : ITrackingRates, IEnumerable
    {
        private readonly DriveRates[] trackingRates = { DriveRates.driveSidereal, DriveRates.driveSolar, DriveRates.driveLunar };

        public int Count
        {
            get { return trackingRates.Length; }
        }

        public DriveRates this[int index]
        {
            get { return trackingRates[index - 1]; }
        }

        public IEnumerator GetEnumerator()
        {
            return trackingRates.GetEnumerator();
        }

        public void Dispose()
        {
        }
    }
}
