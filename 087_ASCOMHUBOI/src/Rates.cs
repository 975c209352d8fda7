using System.Collections;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.HUBOI
{
    /// <summary>A range of axis rates, in degrees a second.</summary>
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
        public void Dispose() { }
    }

    /// <summary>
    /// The rates that MoveAxis takes on the RA and Dec axes: from the mount's centring speed to its slew speed, as
    /// the window last read them; none on the third axis. As in every ASCOM collection, the first item is [1].
    /// </summary>
    [ComVisible(false)]
    public class AxisRates : IAxisRates, IEnumerable
    {
        private readonly IRate[] rates;

        public AxisRates(TelescopeAxes axis)
        {
            rates = axis == TelescopeAxes.axisTertiary ? new IRate[0]
                : new IRate[] { new Rate(SharedResources.nSlewSpeed1 * 15.0 / 3600, SharedResources.nSlewSpeed3 * 15.0 / 3600) };
        }

        public int Count => rates.Length;
        public IRate this[int index] => rates[index - 1];
        public IEnumerator GetEnumerator() => rates.GetEnumerator();
        public void Dispose() { }
    }

    /// <summary>The tracking rates that TrackingRate sets.</summary>
    [ComVisible(false)]
    public class TrackingRates : ITrackingRates, IEnumerable
    {
        private readonly DriveRates[] rates = { DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar };

        public int Count => rates.Length;
        public DriveRates this[int index] => rates[index - 1];
        public IEnumerator GetEnumerator() => rates.GetEnumerator();
        public void Dispose() { }
    }
}
