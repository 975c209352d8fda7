using ASCOM.DeviceInterface;
using System.Collections;
using System.Runtime.InteropServices;

namespace ASCOM.DalsaBex.Telescope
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

    /// <summary>The rates at which an axis moves; as in every ASCOM collection, the first item is [1].</summary>
    [ComVisible(false)]
    public class AxisRates : IAxisRates, IEnumerable
    {
        private readonly IRate[] rates;

        public AxisRates(params IRate[] rates)
        {
            this.rates = rates;
        }

        public int Count => rates.Length;
        public IRate this[int index] => rates[index - 1];
        public IEnumerator GetEnumerator() => rates.GetEnumerator();
        public void Dispose() { }
    }

    /// <summary>The tracking rates of the mount's "track" instruction.</summary>
    [ComVisible(false)]
    public class TrackingRates : ITrackingRates, IEnumerable
    {
        private readonly DriveRates[] rates = { DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar, DriveRates.driveKing };

        public int Count => rates.Length;
        public DriveRates this[int index] => rates[index - 1];
        public IEnumerator GetEnumerator() => rates.GetEnumerator();
        public void Dispose() { }
    }
}
