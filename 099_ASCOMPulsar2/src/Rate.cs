using ASCOM.DeviceInterface;
using System.Runtime.InteropServices;

namespace ASCOM.Pulsar2
{
    /// <summary>
    /// One entry of AxisRates: the lowest and highest rate of a range, in the units MoveAxis takes.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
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
}
