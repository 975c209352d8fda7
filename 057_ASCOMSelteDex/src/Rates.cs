using System.Collections;
using ASCOM.DeviceInterface;

namespace ASCOM.SelteDex
{
    /// <summary>
    /// The rate lists of the Telescope drivers on this command set (047 here; 105 and 056 take them
    /// through aliases): MoveAxis takes 0 to 4 degrees a second on the primary and secondary axes and
    /// none on the tertiary; the mount tracks at the sidereal rate only. Indexes start at 1.
    /// </summary>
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

    public class AxisRates : IAxisRates
    {
        private readonly Rate[] rates;

        public AxisRates(TelescopeAxes axis)
        {
            rates = axis == TelescopeAxes.axisTertiary ? new Rate[0] : new[] { new Rate(0, 4) };
        }

        public int Count => rates.Length;
        public IRate this[int index] => rates[index - 1];
        public IEnumerator GetEnumerator() => rates.GetEnumerator();
        public void Dispose() { }
    }

    public class TrackingRates : ITrackingRates
    {
        private readonly DriveRates[] rates = { DriveRates.driveSidereal };

        public int Count => rates.Length;
        public DriveRates this[int index] => rates[index - 1];
        public IEnumerator GetEnumerator() => rates.GetEnumerator();
        public void Dispose() { }
    }
}
